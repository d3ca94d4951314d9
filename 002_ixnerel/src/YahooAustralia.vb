''' <summary>
''' Collects cinema screening times and film details for one location and date from saved web pages,
''' and records them in a MediaLibrary. The constructor builds a YahooAustraliaTheaterList, which
''' downloads or reuses the listing page and returns the theater names. GetMovieData must be called
''' after the constructor, because it rereads that same listing file. For each listed theater that
''' appears in the valid list, GetMovieData walks the theater's table one cell at a time and adds
''' each film as a location entry with its times. For films not yet in the library, it reads the
''' film's detail page for rating, runtime, poster and credits, and the sTitle and sTheater fields
''' carry the current film between the helpers.
''' </summary>
Public Class YahooAustralia
    Inherits Yahoo_Australia_Common_Declarations
    Implements IDisposable

    ''' <summary>
    ''' Used both in log text and in the location key passed to the library, so changing it changes
    ''' the keys stored there.
    ''' </summary>
    Private Const DATE_VIEW_FORMAT As String = "MM/dd/yyyy"

    ''' <summary>
    ''' Tag names written into the MediaLibrary; GetMovieData registers all of them before any value
    ''' is added.
    ''' </summary>
    Private Const RATING As String = "Rating"
    Private Const DURATION As String = "Runtime"
    Private Const MOVIE_TIMES As String = "Times"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const GENRE As String = "Genre"
    Private Const STARRING As String = "Actors"
    Private Const DIRECTOR As String = "Director"
    Private Const DISTRIBUTOR As String = "Distributor"
    Private Const CRITICS_GRADE As String = "CriticsGrade"
    Private Const USER_GRADE As String = "YahooUserGrade"

    ''' <summary>
    ''' Indexed by Date.DayOfWeek, which runs from Sunday as 0 to Saturday as 6, so the order must
    ''' stay Sunday-first; a Wednesday target date gives index 3.
    ''' </summary>
    Private DaysOfWeek() As Object = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
    Private oTheaterList As YahooAustraliaTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    Private asValidTheaters() As String
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    ''' <summary>
    ''' Despite its prefix this is a Boolean; GetMoreMovieData checks it to decide whether to set a
    ''' poster value at all.
    ''' </summary>
    Private sDownloadPosters As Boolean
    ''' <summary>
    ''' Rebuilt by GetMovieList for each theater in page order, and GetMovieData relies on that
    ''' order to pair each title with the next table cell.
    ''' </summary>
    Private asMovieList() As String
    ''' <summary>
    ''' Set by GetMovieData before the helpers run, because GetNextMovieData and GetMoreMovieData
    ''' key every library value by sTitle.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String

    ''' <summary>
    ''' Stores the settings, mostly into fields inherited from the base declarations, and then
    ''' builds the theater list at once, so constructing this object already reads or downloads the
    ''' listing page.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        ' The cleaned location must match the one YahooAustraliaTheaterList cleans, because
        ' GetMovieData rebuilds the listing file name from it.
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation, False)

        asValidTheaters = ValidTheaters

        dTargetDate = TargetDate

        sPosterImageTag = PosterImageTag

        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters

        oLogFile.AddEntry("[YahooAustralia] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        oTheaterList = New YahooAustraliaTheaterList(sPostalOrCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList
        oLogFile.AddEntry("[YahooAustralia] Downloaded.")
        oLogFile.AddEntry("")
    End Sub

    Public Sub GetMovieData()
        Dim sEmptyRuntime As String

        Dim iCtr As Integer
        Dim sTheaterPage As String
        Dim sTitlePage As String

        Dim iCtr2 As Integer
        Dim sMovieURL As String

        Dim sTempFilePath As String

        ' Builds the same file name that YahooAustraliaTheaterList wrote; line breaks are then
        ' removed so that the markers searched for below can match across lines.
        sTheaterPage = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        sTheaterPage = Replace(sTheaterPage, vbCr, "")
        sTheaterPage = Replace(sTheaterPage, vbLf, "")

        oMediaLibrary.AddLocationTag(MOVIE_TIMES)

        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(CRITICS_GRADE)
        oMediaLibrary.AddMediaTag(USER_GRADE)

        For iCtr = 0 To UpBound(asTheaterList, 1)
            sTheater = asTheaterList(iCtr)
            If ArraySearch(asValidTheaters, sTheater) > -1 Then
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")
                sTitlePage = sTheaterPage
                ' Keeps this theater's table, from the anchor that ends with the theater name and
                ' a space up to the closing table tag, then drops two leading cells so the text
                ' starts at the film cells.
                sTitlePage = GetSubString(sTitlePage, """>" & sTheater & " ", "</table>")
                sTitlePage = GetSubString(sTitlePage, "</td>", "")
                sTitlePage = GetSubString(sTitlePage, "</td>", "")
                ' When the first cell holds "- mins", it is skipped before the first film.
                sEmptyRuntime = "> - mins<"
                If InStr(GetSubString(sTitlePage, "", "</td>"), sEmptyRuntime) > 0 Then
                    sTitlePage = GetSubString(sTitlePage, sEmptyRuntime, "")
                    sTitlePage = GetSubString(sTitlePage, "</td>", "")
                End If
                Call GetMovieList(sTitlePage)
                ' sTitlePage works as a cursor: one cell is removed after each title, so
                ' GetMovieTimes and GetNextMovieData read the first remaining cell, which must
                ' belong to that title.
                For iCtr2 = 0 To UpBound(asMovieList, 1)
                    sTitle = asMovieList(iCtr2)
                    ' The location key is the date followed by the weekday name; a Friday target
                    ' date gives the formatted date followed by " - Friday".
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sTitlePage))
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")
                    ' Details are gathered only the first time a title is seen, so a film shown at
                    ' several theaters takes its rating and runtime from the first theater that
                    ' lists it.
                    If oMediaLibrary.MediaExists(sTitle) = False Then
                        oMediaLibrary.AddMedia(sTitle)
                        sMovieURL = GetNextMovieData(sTitlePage)
                        ' "N/A" means no film link was found in the cell, and then no detail page
                        ' is read.
                        If sMovieURL <> "N/A" Then
                            sTempFilePath = sTempFolderPath & CleanUpFileName(sTitle) & TEMP_FILE_EXT
                            ' Each detail page is saved under its cleaned title with TEMP_FILE_EXT
                            ' and reused if it already exists; Dispose deletes these files.
                            If FileExists(sTempFilePath) = False Then
                                Call SaveWebPageToFile(sTempFilePath, sMovieURL, True)
                            End If
                            Call GetMoreMovieData(sTempFilePath)
                        End If
                    End If
                    sTitlePage = GetSubString(sTitlePage, "</td>", "")
                Next iCtr2
            End If
        Next iCtr

        ' Deletes every listing file matching the theater pattern in the temp folder, so the next
        ' run downloads the listing again.
        oTheaterList.Dispose()

        oLogFile.AddEntry("[YahooAustralia] Completed.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Collects the link text of each anchor starting with `&lt;a class=` in order. After each
    ''' match the input is cut past it so the next search finds the following anchor. The loop ends
    ''' when GetSubString returns "N/A", and anchors with empty text are not added.
    ''' </summary>
    Private Sub GetMovieList(ByVal moviehtml As String)
        Dim sHREF As Object

        Erase asMovieList

        Do
            sHREF = GetSubString(moviehtml, "<a class=", "</a>")
            If sHREF <> "N/A" Then
                moviehtml = Mid(moviehtml, InStr(moviehtml, sHREF) + Len(sHREF))
                ' Keeps the text after the first '>', which is the visible link text rather than
                ' the class attribute.
                sHREF = GetSubString(sHREF, ">", "")
                If sHREF <> "" Then
                    ReDim Preserve asMovieList(UpBound(asMovieList, 1) + 1)
                    asMovieList(UpBound(asMovieList, 1)) = sHREF
                End If
            End If
        Loop Until sHREF = "N/A"
    End Sub

    ''' <summary>
    ''' Looks only at the first cell of the text it is given, takes what follows "Screening Times:",
    ''' strips the tags and trims the result.
    ''' </summary>
    Private Function GetMovieTimes(ByVal moviehtml As String) As String
        Dim sMovieTimes As Object

        moviehtml = GetSubString(moviehtml, "<td", "</td>")

        sMovieTimes = moviehtml
        sMovieTimes = GetSubString(sMovieTimes, "Screening Times:", "")
        sMovieTimes = StripAnyHTML(sMovieTimes)
        GetMovieTimes = Trim(sMovieTimes)
    End Function

    ''' <summary>
    ''' Uses the first cell only. The film address runs from the site base address to the closing
    ''' quote and '&gt;' of its link. Rating and runtime come from the small text in the cell's
    ''' first div, split at " - ", so "M - 120 mins" yields "M" and "120 mins".
    ''' </summary>
    Private Function GetNextMovieData(ByVal theaterhtml As String) As String
        Dim sMovieURL As Object
        Dim scratchpad As Object

        theaterhtml = GetSubString(theaterhtml, "<td", "</td>")

        scratchpad = theaterhtml
        Dim sTag As Object = "http://au.movies.yahoo.com/"
        scratchpad = GetSubString(scratchpad, sTag, """>")
        ' The base address is put back in front because the extracted text begins after it.
        If scratchpad <> "N/A" Then scratchpad = sTag & scratchpad
        sMovieURL = scratchpad

        scratchpad = theaterhtml
        scratchpad = GetSubString(scratchpad, "<div", "</div>")
        scratchpad = GetSubString(scratchpad, "<small>", "</small>")
        sTag = " - "
        oMediaLibrary.AddMediaValue(sTitle, RATING, GetSubString(scratchpad, "", sTag))
        oMediaLibrary.AddMediaValue(sTitle, DURATION, GetSubString(scratchpad, sTag, ""))

        GetNextMovieData = sMovieURL
    End Function

    ''' <summary>
    ''' Reads the saved detail page and searches each field separately in a fresh copy of the whole
    ''' page, so a missing section skips only that field. Where a section is found, the value is
    ''' trimmed and stored under sTitle.
    ''' </summary>
    Private Sub GetMoreMovieData(ByVal filepath As String)
        Dim sMoreMovieData As Object
        Dim scratchpad As Object
        Dim iCtr As Object
        Dim sTag As Object

        sMoreMovieData = ReadTextFile(filepath)
        sMoreMovieData = Replace(sMoreMovieData, vbCr, "")
        sMoreMovieData = Replace(sMoreMovieData, vbLf, "")

        If sDownloadPosters = True Then
            ' An existing local jpg named after the cleaned title is preferred. Otherwise the
            ' poster value is the remote jpg address found in the page, and nothing is downloaded
            ' here.
            If FileExists(sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg") = True Then
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg")
            Else
                scratchpad = sMoreMovieData
                sTag = "http://movies"
                scratchpad = GetSubString(scratchpad, sTag, ".jpg")
                If scratchpad <> "N/A" Then
                    scratchpad = sTag & scratchpad & ".jpg"
                    oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, scratchpad)
                End If
            End If
        End If

        scratchpad = sMoreMovieData
        scratchpad = GetSubString(scratchpad, "<b>Release Date:</b>", "</tr>")
        If scratchpad <> "N/A" Then
            scratchpad = StripAnyHTML(scratchpad)
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Trim(scratchpad))
        End If

        scratchpad = sMoreMovieData
        scratchpad = GetSubString(scratchpad, "<b>Details:</b>", "</tr>")
        scratchpad = StripAnyHTML(scratchpad)
        ' The Details row is reduced around a comma by GetSubStringLastFirst before being stored
        ' as the genre.
        scratchpad = GetSubStringLastFirst(scratchpad, ",", "")
        If scratchpad <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, GENRE, Trim(scratchpad))
        End If

        scratchpad = sMoreMovieData
        scratchpad = GetSubString(scratchpad, "<b>Starring:</b>", "</tr>")
        If scratchpad <> "N/A" Then
            scratchpad = StripAnyHTML(scratchpad)
            ' Non-breaking space entities and the full-cast link text are turned into spaces so
            ' that only the names remain after trimming.
            scratchpad = Replace(scratchpad, "&nbsp;", " ")
            scratchpad = Replace(scratchpad, "[full cast]", " ")
            oMediaLibrary.AddMediaValue(sTitle, STARRING, Trim(scratchpad))
        End If

        scratchpad = sMoreMovieData
        scratchpad = GetSubString(scratchpad, "<b>Directed by:</b>", "</tr>")
        If scratchpad <> "N/A" Then
            scratchpad = StripAnyHTML(scratchpad)
            scratchpad = Replace(scratchpad, "&nbsp;", " ")
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Trim(scratchpad))
        End If

        scratchpad = sMoreMovieData
        scratchpad = GetSubString(scratchpad, "<b>Local Distributors:</b>", "</tr>")
        If scratchpad <> "N/A" Then
            scratchpad = StripAnyHTML(scratchpad)
            oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Trim(scratchpad))
        End If

        scratchpad = sMoreMovieData
        ' The grade counts the "s_on.gif" images in the section, and each loop step cuts past one
        ' of them; three images store "3/5". With no images, no grade is stored.
        scratchpad = GetSubString(scratchpad, "<b>FILMINK</b>", "</table>")
        If scratchpad <> "N/A" Then
            iCtr = 0
            sTag = "s_on.gif"
            Do While InStr(scratchpad, sTag) > 0
                iCtr = iCtr + 1
                scratchpad = GetSubString(scratchpad, sTag, "")
            Loop
            If iCtr > 0 Then
                oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, iCtr & "/5")
            End If
        End If

        scratchpad = sMoreMovieData
        ' The user grade is counted the same way over the user-reviews row.
        scratchpad = GetSubString(scratchpad, ">User Reviews</td>", "</tr>")
        If scratchpad <> "N/A" Then
            iCtr = 0
            sTag = "s_on.gif"
            Do While InStr(scratchpad, sTag) > 0
                iCtr = iCtr + 1
                scratchpad = GetSubString(scratchpad, sTag, "")
            Loop
            If iCtr > 0 Then
                oMediaLibrary.AddMediaValue(sTitle, USER_GRADE, iCtr & "/5")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every file matching *-ya.tmp in the temp folder, including detail pages left by
    ''' earlier runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteFileSpec(sTempFolderPath & "*-ya.tmp")
    End Sub
End Class

''' <summary>
''' Reads or downloads the cinema listing page for one location and date and fills the inherited
''' asTheaterList from it during construction.
''' </summary>
Public Class YahooAustraliaTheaterList
    Inherits Yahoo_Australia_Common_Declarations
    Implements IDisposable

    Private Const DATE_URL_FORMAT As String = "yyyy-MM-dd"

    Public Sub New(ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation, False)

        dTargetDate = TargetDate

        sTempFolderPath = TempFolderPath

        CreateTheaterList()
    End Sub

    Private Sub CreateTheaterList()
        Dim sTheaterHTML As Object
        Dim sTheaterName As Object

        ' The listing is cached per location and date, so repeat runs for the same location and day
        ' skip the download.
        If FileExists(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) = False Then
            ' The request uses the yyyy-MM-dd date, while the saved file name uses
            ' DATE_FILE_FORMAT.
            SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://au.movies.yahoo.com/Screening+Times/cinemas/?s=" & sPostalOrCityLocation & "&d=" & Format(dTargetDate, DATE_URL_FORMAT), True)
        End If

        sTheaterHTML = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        ' Only the text between the "Change Location" marker and the next table is scanned. Each
        ' pass moves past the next onClick and takes the anchor text up to </a>, ending at "N/A".
        sTheaterHTML = GetSubString(sTheaterHTML, ">Change Location<", "<table")
        Do
            sTheaterHTML = GetSubString(sTheaterHTML, "onClick=", "")
            sTheaterName = GetSubString(sTheaterHTML, """>", "</a>")
            If sTheaterName <> "N/A" Then
                ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                asTheaterList(UpBound(asTheaterList, 1)) = sTheaterName
            End If
        Loop Until sTheaterName = "N/A"
    End Sub

    Public Function GetTheaterList() As String()
        GetTheaterList = asTheaterList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the saved listing pages for every location and date that match the pattern.
        DeleteFileSpec(sTempFolderPath & "YahooAustralia-*.tmp")
    End Sub
End Class

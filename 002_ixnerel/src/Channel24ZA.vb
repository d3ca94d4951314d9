''' <summary>
''' Adds films, their details and per-theater showtimes for one date to the media library, caching
''' each downloaded page in the temp folder.
''' </summary>
Public Class Channel24ZA
    Inherits Channel24_ZA_Common_Declarations
    Implements IDisposable

    ' Used for webrequest and receive parameters
    Private Const DATE_VIEW_FORMAT As String = "dd.MM.yyyy"

    ' Media Tags
    Private Const MOVIE_TIMES As String = "Times"
    Private Const USER_REVIEW As String = "ImdbUserReview"
    Private Const STARRING As String = "Actors"
    Private Const DIRECTOR As String = "Director"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const GENRE As String = "Genre"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const DURATION As String = "Runtime"
    Private Const RATING As String = "Rating"

    ' Required objects
    Private oTheaterList As Channel24ZATheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    ' Used to hold the list of VALID theaters.
    Private asValidTheaters() As String

    Private sPosterFolderPath As String
    Private sPosterQuality As String
    Private sDownloadFile As Boolean

    Private sTrailerFolderPath As String

    ' keeps a list of all movies parsed....
    Private asMovieList() As String
    Private asMovieUrl() As String
    Private sTitle As String

    Private sTheater As String

    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, _
            ByVal PostalOrCityLocation As String, _
            ByVal ValidTheaters() As String, _
            ByVal TargetDate As Date, _
            ByVal TempFolderPath As String)

        ' Save the object references
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        ' Save the required location parameters.
        sPostalOrCityLocation = PostalOrCityLocation
        asValidTheaters = ValidTheaters
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        ' Start by downloading the list of cities.
        oLogFile.AddEntry("[C24ZA] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        ' The theater list is built straight away, and its name and code arrays share indexes.
        oTheaterList = New Channel24ZATheaterList(sPostalOrCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList
        asTheaterCodeList = oTheaterList.GetTheaterCodeList

        oLogFile.AddEntry("[C24ZA] Downloaded.")
        oLogFile.AddEntry("")

    End Sub

    Public Sub GetMovieData()
        ' Declare variables.

        Dim intTheater As Integer
        Dim intMovie As Integer

        ' This is the HTML that contains the list of movies for a particular theater and day.
        Dim sTheaterMovieListHtml As String
        Dim sMovieHtml As String
        Dim sMovieUrl As String

        ' We will add some fields...
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(USER_REVIEW)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(RATING)

        ' First let's get a comprehensive list of ALL movies in the search area.
        ' We Will Loop through all theaters.
        ' we'll parse out the movie list that is playing at that theater for the selected day.

        ' Loop through all theaters, but only process our Valid theater list entries
        For intTheater = 0 To Common.UpBound(asTheaterList, 1)

            sTheater = asTheaterList(intTheater)

            ' Theaters are matched on the exact display name.
            If Common.ArraySearch(asValidTheaters, sTheater) > -1 Then
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                ' Time to start with our movie list.
                ' First task is to download all the things we'll need.
                ' The theater movie list webpage.
                ' Check to see if the Theater/day webpage has NOT already been downloaded.
                sMovieUrl = "http://www.channel24.co.za/Content/Movies/Showtimes?CinemaId=" & asTheaterCodeList(intTheater)

                ' The cache file is keyed on the date and the theater's index in the list, not on
                ' its code.
                If Not Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & intTheater & TEMP_FILE_EXT) Then
                    ' Then we download it.
                    Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & intTheater & TEMP_FILE_EXT, sMovieUrl, False)
                End If
                ' We Will load the unformated source for both the Theater.
                sTheaterMovieListHtml = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & intTheater & TEMP_FILE_EXT)
                sTheaterMovieListHtml = Replace(sTheaterMovieListHtml, vbCr, "")
                sTheaterMovieListHtml = Replace(sTheaterMovieListHtml, vbLf, "")
                ' Fills asMovieList and asMovieUrl for this theater, replacing the previous
                ' theater's films.
                GetMovieList(sTheaterMovieListHtml)

                ' Process movies at this theater
                For intMovie = 0 To Common.UpBound(asMovieList, 1)
                    sTitle = asMovieList(intMovie)
                    ' Create the Movie HTML Filepath and filename
                    sMovieHtml = sTheaterMovieListHtml
                    ' Location names take the form "dd.MM.yyyy - " followed by the DaysOfWeek
                    ' entry for the target date.
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sMovieHtml, asMovieUrl(intMovie)))

                    ' Give log file some feedback
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    ' Check to see if the Movie webpage has NOT already been downloaded
                    If Not oMediaLibrary.MediaExists(sTitle) Then
                        ' Start by getting the info url.
                        ' First we check to see if the web page has been already downloaded
                        ' Film pages are cached under "-film-" plus the title, apart from the theater
                        ' pages cached under their index.
                        If Not Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-film-" & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT) Then
                            ' We don't need to save computing timeby downloading it again.
                            sMovieUrl = asMovieUrl(intMovie)
                            ' A site-relative link is fetched from the site's host.
                            If sMovieUrl.StartsWith("/") Then sMovieUrl = "http://www.channel24.co.za" & sMovieUrl
                            Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-film-" & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT, sMovieUrl, False)
                        End If
                        ' We Will load the formated source for the movie page.
                        sMovieHtml = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & "-film-" & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT)

                        ' And we are ready to go.
                        oMediaLibrary.AddMedia(sTitle)
                        ' GetMoreMovieData writes to the title held in sTitle, so that field must
                        ' still hold this film and AddMedia must come first.
                        GetMoreMovieData(sMovieHtml)
                    End If
                    System.Threading.Thread.Sleep(10)
                Next
            End If
        Next

        ' Dispose of the Theater List Object
        oTheaterList.Dispose()

        oLogFile.AddEntry("[C24ZA] Completed.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Each chunk between film headings yields a title and a link. The arrays are reset first and
    ''' stay Nothing when no film is found.
    ''' </summary>
    Private Function GetMovieList(ByVal moviehtml As String) As String()

        asMovieList = Nothing
        asMovieUrl = Nothing
        '<div??class="name">
        '    <h5><a?href="/Content/Movies/ManonsLevenAfdruk"?>Manon??<span>Divergent</span></a></h5>
        Dim str As String
        Dim sTitle As String
        Dim sMovieUrl As String

        Do
            ' Jumps past the next film heading. When none is left this returns "N/A" and ends the
            ' loop.
            moviehtml = Common.GetSubString(moviehtml, "</a>    <h5><a href=", "")
            ' The chunk runs up to the film's times block, and a film without one is skipped.
            str = Common.GetSubString(moviehtml, "", "<div class=""times"">")
            If str <> "N/A" Then
                sTitle = Common.StripAnyHTML(Common.GetSubString(moviehtml, ">", "</h5"))
                ' The link before "Review</a>" is preferred. Otherwise the first quoted value in
                ' the chunk, the heading link, is used.
                sMovieUrl = Common.GetSubString(str, "<span", "Review</a>")
                sMovieUrl = Common.CleanUpHtmlText(Common.GetSubStringLastFirst(sMovieUrl, "href=""", """"))
                If (sMovieUrl = "N/A") Or (sMovieUrl = "") Then
                    ' This must be an uncategorised movie without a review!!
                    sMovieUrl = Common.CleanUpHtmlText(Common.GetSubString(str, """", """"))
                End If

                If Not asMovieList Is Nothing Then
                    ' Titles are unique per theater, and the two arrays grow together so a title
                    ' and its URL share an index.
                    If (Common.ArraySearch(asMovieList, sTitle) = -1) Then
                        ' Ok, this must be a new movie name.
                        ' expand the Theater list array
                        ReDim Preserve asMovieList(Common.UpBound(asMovieList, 1) + 1)
                        ' and add it.
                        asMovieList(Common.UpBound(asMovieList, 1)) = Trim(sTitle)
                        ReDim Preserve asMovieUrl(Common.UpBound(asMovieUrl, 1) + 1)
                        ' and add it.
                        asMovieUrl(Common.UpBound(asMovieUrl, 1)) = Trim(sMovieUrl)
                    End If
                Else
                    ' Ok, this must be a new movie name.
                    ' expand the Theater list array
                    ReDim Preserve asMovieList(Common.UpBound(asMovieList, 1) + 1)
                    ' and add it.
                    asMovieList(Common.UpBound(asMovieList, 1)) = Trim(sTitle)
                    ReDim Preserve asMovieUrl(Common.UpBound(asMovieUrl, 1) + 1)
                    ' and add it.
                    asMovieUrl(Common.UpBound(asMovieUrl, 1)) = Trim(sMovieUrl)
                End If
            End If
            System.Threading.Thread.Sleep(10)
        Loop Until moviehtml = "N/A"
    End Function

    ''' <summary>
    ''' Narrows the theater page to this film's section, then to the heading for the target day,
    ''' then to the text before the next div.
    ''' </summary>
    Private Function GetMovieTimes(ByVal moviehtml As String, ByVal url As String) As String
        ' We will try and find the start of the correct day, then get the SUBstring from there.
        Dim sTimes As String = ""

        moviehtml = Common.GetSubString(moviehtml, url, "&nbsp;</div>            <div")
        ' The day number has no leading zero, so the 8th matches " 8 ", and Months is read from
        ' index 0 for January.
        moviehtml = Common.GetSubString(moviehtml, ">" & DaysOfWeek(dTargetDate.DayOfWeek) & " " & dTargetDate.Day & " " & Months(dTargetDate.Month - 1) & "</div>", "")
        sTimes = Common.GetSubString(moviehtml, "", "<div")
        ' If no div follows the times, the rest of the text is kept.
        If sTimes <> "N/A" Then moviehtml = sTimes
        sTimes = Common.StripAnyHTML(moviehtml)
        sTimes = Common.RemoveExtraSpaces(sTimes)

        ' To prevent misleading information, only pass it through to the library if it is not a N/A (can't find that day).
        If (sTimes <> "") And (sTimes <> "N/A") Then Return sTimes

        ' Returns "" rather than "N/A" when the film or day is not found, so no false time is
        ' stored.
        Return ""

    End Function

    ''' <summary>
    ''' Removes CRLF pairs and one trailing period, so "Drama.." followed by a line break becomes
    ''' "Drama.".
    ''' </summary>
    Private Function Normalize(ByVal text As String) As String
        'Text cleaning
        Dim stringNew As String = Trim(text.Replace(vbCrLf, ""))
        If stringNew.EndsWith(".") Then
            stringNew = stringNew.Substring(0, stringNew.Length - 1)
        End If
        Return stringNew.Trim
    End Function

    ''' <summary>
    ''' A single character is fully upper-cased and an empty string comes back empty. Only the first
    ''' letter of longer text changes.
    ''' </summary>
    Private Function FirstLetterUpCase(ByVal s As String) As String
        If (Not String.IsNullOrEmpty(s)) AndAlso (s.Length > 1) Then
            Return Char.ToUpper(s(0)) + s.Substring(1)
        End If
        Return s.ToUpper
    End Function

    ''' <summary>
    ''' Reads film details for the title in sTitle. Pages with a reviews block use the dt/dd layout,
    ''' and other pages only give release date, age rating and runtime.
    ''' </summary>
    Private Sub GetMoreMovieData(ByVal htmltext As String)
        ' >More Info</a>   </div>  <div class="bodycopy">   Director <div>Juan Carlos Fresnadillo</di                <div class="bodycopy">   Action Fantasy Sci-Fi Thriller 15PG (Parental Guidance) Universal Studios 27 Sep 2013 122 mins A pulsating thriller from... <a href="/Content/Movies/GravedadAfdruk"> More Info</a>   </div>  <div class="bodycopy>    <br /><strong>Release Date</strong> 08 Nov 2013 <br /><strong>Age Restriction</strong> PG (Parental Guidance)<br /><br /><strong>Duration</strong> 110 mins<br />

        Dim str As Object

        If htmltext.IndexOf("<div class=""reviews"">") > 0 Then
            str = htmltext
            str = Common.GetSubString(str, "<div class=""bodycopy"">", "<br><br><b>")
            If str <> "N/A" Then
                str = Common.GetSubString(str, "</b>", "")
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, STARRING, str)
            End If
            str = htmltext
            ' When both this and the bodycopy line are found, STARRING receives two values, with
            ' the Cast list added second.
            str = Common.GetSubString(str, "Cast</dt>", "</dd")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, STARRING, str)
            End If
            str = htmltext
            str = Common.GetSubString(str, "Director</dt>", "</dd")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, str)
            End If

            str = htmltext
            str = Common.GetSubString(str, "Time</dt>", "</dd")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, DURATION, str)
            End If

            str = htmltext
            str = Common.GetSubString(str, "Genre</dt>", "</dd")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, GENRE, str)
            End If

            str = htmltext
            str = Common.GetSubString(str, "Age Restric.</dt>", "</dd")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, RATING, str)
            End If

            str = htmltext
            str = Common.GetSubString(str, "Release Date</dt>", "</dd")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, str)
            End If
            ' It must be an old layout, so do the original cleanup
        Else
            ' Duplicate test the release date record does not exist./
            str = htmltext
            str = Common.GetSubString(str, "<strong>Release Date</strong>", "<br />")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, str)
            End If

            ' Duplicate Rating record
            str = htmltext
            str = Common.GetSubString(str, "<strong>Age Restriction</strong>", "<br />")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, RATING, str)
            End If

            ' Duplicat Runtime
            str = htmltext
            str = Common.GetSubString(str, "<strong>Duration</strong>", "<br />")
            If str <> "N/A" Then
                str = Common.StripAnyHTML(str)
                str = Common.CleanUpHtmlText(str).Trim
                oMediaLibrary.AddMediaValue(sTitle, DURATION, str)
            End If

        End If
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Common.DeleteFileSpec(sTempFolderPath & "*-c24.tmp")
    End Sub
End Class

''' <summary>
''' Scrapes cinema showtimes and film details for one location and date from the Spanish Yahoo
''' movies site into a MediaLibrary, logging progress as it goes. Construction builds a
''' YahooSpainTheaterList, which downloads or reuses the cached page text and supplies the cinema
''' names. GetMovieData then reads that same cache file, cuts out each allowed cinema's section and
''' records its films with their times. For each title not yet in the library, it fetches the film
''' page once and passes it to GetMoreMovieData. The current title is shared through a field, so it
''' must be set before the detail parsers run.
''' </summary>
Public Class YahooSpain : Inherits Yahoo_Spain_Common_Declarations : Implements IDisposable

#Region "Constants"
    Private Const DATE_VIEW_FORMAT As String = "dd/MM/yyyy"
    Private Const RATING As String = "Rating"
    Private Const DURATION As String = "Runtime"
    Private Const MOVIE_TIMES As String = "Times"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const DISTRIBUTOR As String = "Distributor"
    Private Const STARRING As String = "Actors"
    Private Const DIRECTOR As String = "Director"
    Private Const GENRE As String = "Genre"
    Private Const CRITICS_GRADE As String = "CriticsGrade"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Indexed by Date.DayOfWeek, which counts from Sunday as 0, so a Monday maps to "lun".
    ''' </summary>
    Private DaysOfWeek() = {"dom", "lun", "mar", "mie", "jue", "vie", "sab"}
    Private Const TRAILER_AVAILABLE As String = "Trailer"
    Private oTheaterList As YahooSpainTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    Private asValidTheaters() As String
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    Private sDownloadPosters As Boolean
    Private asMovieList() As String
    ''' <summary>
    ''' Set by GetMovieData for each film and read by GetMoreMovieData, which takes no title
    ''' argument; sTheater likewise holds the cinema being processed.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String
#End Region

    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean)
        'our constructor...
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, False)

        asValidTheaters = ValidTheaters
        dTargetDate = TargetDate

        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters

        oLogFile.AddEntry("[YahooSpain] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        ' The theater list does its downloading here, and the cache file it writes is what
        ' GetMovieData reads later.
        oTheaterList = New YahooSpainTheaterList(sPostalOrCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList()
        oLogFile.AddEntry("[YahooSpain] Downloaded.")
        oLogFile.AddEntry("")
    End Sub

    Public Sub GetMovieData()
        Dim i, j As Integer
        Dim sValue As String
        Dim sMovieHTML, sList As String

        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(CRITICS_GRADE)
        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)

        ' Reads the joined cinema pages the theater list wrote, with line breaks removed so that
        ' markers split across lines still match.
        sList = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        sList = Replace(sList, vbCr, "")
        sList = Replace(sList, vbLf, "")
        For i = 0 To UpBound(asTheaterList, 1)
            ' Pauses 50 ms before each cinema in the list, whether or not it is allowed.
            System.Threading.Thread.Sleep(50)

            sTheater = asTheaterList(i)
            ' Only cinemas also found in the configured list are processed; ArraySearch gives -1
            ' for a miss.
            If ArraySearch(asValidTheaters, sTheater) > -1 Then
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                sMovieHTML = sList
                sValue = "en <strong>"
                ' A cinema's section starts after "en <strong>" plus its name and runs to the next
                ' cinema's marker. The last cinema has no marker after it, so its section is cut
                ' at "</table" instead.
                sMovieHTML = Common.GetSubString(sMovieHTML, sValue & sTheater, "")
                If InStr(sMovieHTML, sValue) > 0 Then
                    sMovieHTML = Common.GetSubString(sMovieHTML, "", sValue)
                Else
                    sMovieHTML = Common.GetSubStringFirstLast(sMovieHTML, "", "</table")
                End If

                asMovieList = GetMovieList(sMovieHTML)
                For j = 0 To UpBound(asMovieList, 1)
                    sTitle = asMovieList(j)

                    ' Each entry is keyed by cinema, a label such as "dd/MM/yyyy - lun" for a
                    ' Monday, and title.
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    ' GetMovieTimes reads the first rows of sMovieHTML, and the two "</tr" skips
                    ' at the end of this loop advance it, so each film gets its own times.
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sMovieHTML))
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    ' Details are fetched once per title, so a film shown at several cinemas is
                    ' downloaded only for the first of them.
                    If oMediaLibrary.MediaExists(sTitle) = False Then
                        oMediaLibrary.AddMedia(sTitle)

                        Dim MovieLink As String = GetMovieLink(sTitle, sMovieHTML)

                        If MovieLink <> "N/A" Then
                            ' The film page is cached under the cleaned title and reused if it is
                            ' already present.
                            Dim sTempFile As String = sTempFolderPath & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT
                            If Common.FileExists(sTempFile) = False Then Common.SaveWebPageToFile(sTempFile, MovieLink, True)


                            GetMoreMovieData(sTempFile)

                        End If

                    End If


                    ' Moves past two row ends so that the next film's rows come first for
                    ' GetMovieTimes.
                    sMovieHTML = Common.GetSubString(sMovieHTML, "</tr", "")
                    sMovieHTML = Common.GetSubString(sMovieHTML, "</tr", "")
                Next

            End If
        Next

        ' Deletes the theater list's temp files once all cinemas are done.
        oTheaterList.Dispose()

        oLogFile.AddEntry("[YahooSpain] Completed.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Each pass moves past the next class="cintbl"&gt; marker and takes the text up to
    ''' "&lt;p&gt;", with tags stripped and trimmed, as one title. The loop stops when no marker is
    ''' left, and titles keep their page order.
    ''' </summary>
    Private Function GetMovieList(ByVal moviehtml As String) As String()
        Dim movielist() As String
        Dim sMovie As Object

        Do
            moviehtml = Common.GetSubString(moviehtml, "class=""cintbl"">", "")

            sMovie = moviehtml
            sMovie = Common.GetSubString(sMovie, "", "<p>")
            sMovie = Common.StripAnyHTML(sMovie)
            sMovie = Trim(sMovie)
            If sMovie <> "N/A" Then
                ReDim Preserve movielist(UpBound(movielist, 1) + 1)
                movielist(UpBound(movielist, 1)) = Trim(sMovie)
            End If
        Loop Until sMovie = "N/A"

        Return movielist
    End Function

    Private Function GetMovieTimes(ByVal moviehtml As String) As String
        ' Skips two table openings and keeps the content of the second table between its ">" and
        ' "</table>".
        moviehtml = Common.GetSubString(moviehtml, "<table ", "")
        moviehtml = Common.GetSubString(moviehtml, "<table ", "")
        moviehtml = Common.GetSubString(moviehtml, ">", "</table>")
        Dim sSeparator As Object = ", "
        ' Each cell end becomes ", " so the stripped text reads as a list of times. A single pass
        ' of the double-space Replace turns three spaces into two.
        moviehtml = Replace(moviehtml, "</td>", sSeparator)
        moviehtml = Common.GetSubStringFirstLast(moviehtml, "", sSeparator)
        moviehtml = Common.StripAnyHTML(moviehtml)
        moviehtml = Trim(moviehtml).Replace("  ", " ")

        ' A missing table yields an empty string rather than "N/A".
        Return If(moviehtml = "N/A", "", moviehtml)
    End Function

    ''' <summary>
    ''' Fills the media values for sTitle from a cached film page. Pages without the critics phrase
    ''' are skipped and return "N/A".
    ''' </summary>
    Private Function GetMoreMovieData(ByVal filepath As String) As String
        Dim sValue As String
        Dim sMovieHTML As String
        Dim lPos As Integer

        sMovieHTML = Common.ReadTextFile(filepath)

        sMovieHTML = Replace(sMovieHTML, vbCr, "")
        sMovieHTML = Replace(sMovieHTML, vbLf, "")

        If InStr(sMovieHTML, "os críticos dicen") > 0 Then

            If sDownloadPosters = True Then
                ' A poster already saved as the cleaned title plus ".jpg" is recorded by its local
                ' path; otherwise the remote image address is scraped from the page.
                If Common.FileExists(sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg") = True Then
                    oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg")
                Else
                    sValue = sMovieHTML

                    Dim sMarker = "alt=""" & sTitle & " cartel"""
                    sValue = Common.GetSubString(sValue, "", sMarker)
                    If sValue <> "N/A" Then
                        sMarker = "http://eur.i1.yimg.com"
                        ' The poster address is the last image-host URL before the title's alt
                        ' text, cut at the first ".jpg" after it; without either it stays "N/A".
                        lPos = sValue.LastIndexOf(sMarker)
                        If lPos < 0 Then sValue = "N/A" Else sValue = sValue.Remove(0, lPos)
                        sMarker = ".jpg"
                        sValue = Common.GetSubString(sValue, "", sMarker)
                        If sValue <> "N/A" Then sValue = sValue & sMarker
                    End If

                    If sValue <> "N/A" Then
                        oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sValue)
                    End If

                End If
            End If

            sValue = sMovieHTML
            sValue = Common.GetSubString(sValue, "<dt class='flnone'>" & sTitle, "</dt>").Trim

            If sValue <> "N/A" Then
                ' Only a parenthesised text right after the title becomes an alias, so "(Some
                ' Title)" gives "Some Title".
                If sValue.StartsWith("(") Then
                    sValue = Common.GetSubString(sValue, "(", ")").Trim
                    If sValue <> "N/A" Then
                        oMediaLibrary.AddMediaAlias(sTitle, sValue)
                    End If
                End If
            End If

            'get critic's grade...
            sValue = sMovieHTML
            ' The grade sits between the critics label and stars"; the part after a quote is
            ' trimmed and stored out of five, so 4 becomes "4/5".
            sValue = Common.GetSubString(sValue, "<em>Los críticos dicen:", "stars""")
            sValue = Common.GetSubStringLastFirst(sValue, """", "")
            If sValue <> "N/A" Then
                oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, Trim(sValue) & "/5")
            End If

            'get release date
            sValue = sMovieHTML
            sValue = Common.GetSubString(sValue, "<dt>Estreno</dt><dd>", "</dd>")
            ' Release date, distributor, runtime, plot and director are stored whether they were
            ' found or not; only the actors are checked first.
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Trim(sValue))

            'get distributor
            sValue = sMovieHTML
            sValue = Common.GetSubString(sValue, "<dt>Distribuidora</dt><dd>", "</dd>")
            sValue = Common.StripAnyHTML(sValue)
            oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Trim(sValue))

            'get running times
            sValue = sMovieHTML
            sValue = Common.GetSubString(sValue, "<dt>Duración</dt><dd>", "</dd>")
            sValue = Common.StripAnyHTML(sValue)
            oMediaLibrary.AddMediaValue(sTitle, DURATION, Trim(sValue))

            'get plot outline
            sValue = sMovieHTML
            sValue = Common.GetSubString(sValue, "<h3>Sinopsis</h3>", "</p></div>")
            sValue = Common.StripAnyHTML(sValue)
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, Trim(sValue))

            'get actors
            sValue = sMovieHTML
            sValue = Common.GetSubString(sValue, "<dt>Reparto</dt><dd>", "</dd>")
            If sValue <> "N/A" Then
                sValue = Common.StripAnyHTML(sValue)
                oMediaLibrary.AddMediaValue(sTitle, STARRING, Trim(sValue))
            End If

            'get director
            sValue = sMovieHTML
            sValue = Common.GetSubString(sValue, "<dt>Director</dt><dd>", "</dd>")
            sValue = Common.StripAnyHTML(sValue)
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Trim(sValue))

        Else
            Return "N/A"
        End If

    End Function

    Private Function GetMovieLink(ByVal stitle As String, ByVal moviehtml As String) As String
        Dim sMovieLink As Object

        sMovieLink = moviehtml
        ' The link is the quoted href ending just before the title's anchor text, prefixed with
        ' the site host; "N/A" means it was not found or is not a site path.
        sMovieLink = Common.GetSubString(sMovieLink, "", """>" & stitle)
        sMovieLink = Common.GetSubStringLastFirst(sMovieLink, """", "")

        If sMovieLink = "N/A" OrElse Not sMovieLink.StartsWith("/") Then
            Return "N/A"
        Else
            Return "http://es.movies.yahoo.com" & sMovieLink

        End If
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only this class's cached film pages are removed; the theater list removes its own file.
        Common.DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)
        Common.DeleteFileSpec(sTempFolderPath & "*-ys1.tmp")
        Common.DeleteFileSpec(sTempFolderPath & "*-ys2.tmp")
    End Sub
End Class

''' <summary>
''' Collects one day's cinema programme for a city from kino.de and records it in a MediaLibrary.
''' The constructor builds a KinoGermanyTheaterList, which supplies theater names and the
''' program-path code for each. GetMovieData walks the theaters whose names are in the valid list
''' and caches each program page in the temp folder. It splits each page into titles and showtimes
''' through GetMovieList and GetMovieTimes, then calls GetMoreMovieData once per new title to add
''' alias, poster, plot, genre, runtime, release date, cast, director and trailer. The current title
''' lives in a field, so GetMoreMovieData must run right after sTitle is set; Dispose removes the
''' per-movie cache files and disposes the theater list.
''' </summary>
Public Class KinoGermany
    Inherits Kino_Germany_Common_Declarations
    Implements IDisposable

    'Set the below constants for the site specific settings.

    Private Const DATE_VIEW_FORMAT As String = "dd.MM.yyyy"

    'Set the following movie data fields to grab from the site.
    Private Const MOVIE_TIMES As String = "Times"
    ''' <summary>
    ''' These strings are the tag names registered in GetMovieData and used as keys for
    ''' AddMediaValue and AddLocationValue, so renaming one renames that tag in the library output.
    ''' </summary>
    Private Const DIRECTOR As String = "Director"
    Private Const STARRING As String = "Actors"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const DURATION As String = "Runtime"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const GENRE As String = "Genre"

    Private Const TEMP_FILE_EXT1 = "-kgt1.tmp"
    Private Const TEMP_FILE_EXT2 = "-kgt2.tmp"
    Private Const TRAILER_AVAILABLE As String = "Trailer"

    ''' <summary>
    ''' Indexed by Date.DayOfWeek, which counts from Sunday as 0, so the list must start with
    ''' Sonntag. The names appear in showing labels, and their first two letters build the paths for
    ''' later days.
    ''' </summary>
    Private DaysOfWeek() = {"Sonntag", "Montag", "Dienstag", "Mittwoch", "Donnerstag", "Freitag", "Samstag"}

    Private oTheaterList As KinoGermanyTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    Private asValidTheaters() As String
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    Private sDownloadPosters As Boolean
    Private sTrailerMovieTag As String
    Private sTrailerFolderPath As String
    Private sDownloadFile As Boolean

    ''' <summary>
    ''' Parallel arrays filled by GetMovieList: the URL at index n belongs to the title at index n,
    ''' and holds "N/A" when the title block had no link.
    ''' </summary>
    Private asMovieList() As String
    Private asMovieUrl() As String
    ''' <summary>
    ''' Set by GetMovieData before each call to GetMoreMovieData, which reads it to know which media
    ''' entry to update.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String

    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal CityLocation As String, _
                   ByVal ValidTheaters As String(), ByVal TargetDate As Date, ByVal PosterImageTag As String, _
                   ByVal TrailerMovieTag As String, ByVal TempFolderPath As String, _
                   ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean, _
                   ByVal TrailerFolderPath As String, ByVal DownloadTrailers As Boolean)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sCityLocation = CityLocation
        asValidTheaters = ValidTheaters
        dTargetDate = TargetDate
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters
        sTrailerMovieTag = TrailerMovieTag
        sTempFolderPath = TempFolderPath
        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadTrailers

        oLogFile.AddEntry(SOURCE_LABEL & " Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        ' Names and codes are read right after construction, so the theater list must be complete
        ' once it is built. GetMovieData pairs them by index, so the code at index i must belong
        ' to the name at index i.
        oTheaterList = New KinoGermanyTheaterList(sCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList()
        asTheaterCodeList = oTheaterList.GetTheaterCodeList()
        oLogFile.AddEntry(SOURCE_LABEL & " Downloaded.")
        oLogFile.AddEntry("")
    End Sub

    Public Sub GetMovieData()
        Dim moviehtml As String
        Dim moviesubhtml As String
        Dim sFilePath As String
        Dim sMovieURL As String
        Dim i As Integer
        Dim listcounter As Integer
        Dim programpath As String

        ' Tags are registered before any value is added. The poster and trailer tag names come
        ' from the caller, and the rest come from the constants above.
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
        oMediaLibrary.AddMediaTag(DURATION)
        'The below For...Next loop loops through each theater in the theater list being used for this movie grabber and grabs all the movies
        'currently playing at that theater.
        For i = 0 To Common.UpBound(asTheaterList, 1)
            sTheater = asTheaterList(i)
            'Check to see if you want this location's Movie data, if so grab it, if not, skip it.
            If Common.ArraySearch(asValidTheaters, sTheater) > -1 Then
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")
                programpath = asTheaterCodeList(i)
                ' For today or an earlier date the theater path is used as is. For a later date
                ' the lowercased first two letters of the German weekday are appended, so a
                ' Tuesday adds "di/" from "Dienstag". Fix truncates, so a target time later today
                ' still counts as today.
                If Fix((dTargetDate - Now.Date).TotalDays) > 0 Then
                    programpath = programpath & (DaysOfWeek(dTargetDate.DayOfWeek)).ToString.Substring(0, 2).ToLower & "/"
                End If
                ' The cache name carries the city, the date and the theater index, so the index
                ' must refer to the same theater on every run that day.
                If Not (Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & i & THEATER_TEMP_EXT) = True) Then
                    Common.SaveWebPageToFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & i & THEATER_TEMP_EXT, "http://www.kino.de/kinoprogramm/" & programpath, "ISO-8859-1", False)
                End If
                ' Line breaks are removed after reading so that the markers searched for below
                ' match even where the page wrapped them across lines.
                moviehtml = Common.ReadTextFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & "-" & i & THEATER_TEMP_EXT, "ISO-8859-1")
                moviehtml = Replace(moviehtml, vbCr, "")
                moviehtml = Replace(moviehtml, vbLf, "")
                moviesubhtml = moviehtml

                ' GetMovieList resets both list arrays, so they only ever hold the current
                ' theater's films.
                GetMovieList(moviesubhtml)

                For listcounter = 0 To Common.UpBound(asMovieList, 1)
                    sTitle = asMovieList(listcounter)
                    ' Each showing is keyed by theater, a label such as "dd.MM.yyyy - Samstag",
                    ' and the title. The times value is "" when none was found.
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(moviesubhtml, sTitle))

                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    ' A film shown at several theaters gets its media entry and detail lookup only
                    ' once. Its page is only fetched when GetMovieList found a link.
                    If Not oMediaLibrary.MediaExists(sTitle) Then
                        oMediaLibrary.AddMedia(sTitle)
                        If (Not asMovieUrl(listcounter) = "N/A") Then
                            sMovieURL = "http://www.kino.de" & asMovieUrl(listcounter)
                            ' Detail pages are cached as the cleaned title plus the inherited
                            ' "-kg.tmp" ending, which is the pattern Dispose deletes.
                            sFilePath = sTempFolderPath & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT
                            If Not (Common.FileExists(sFilePath) = True) Then
                                Common.SaveWebPageToFileCodePage(sFilePath, sMovieURL, "ISO-8859-1", False)
                            End If
                            GetMoreMovieData(sFilePath, sMovieURL)
                        End If
                    End If
                Next listcounter
            End If
        Next i

        oTheaterList.Dispose()
        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub

    Private Sub GetMovieList(ByVal moviehtml As String)
        Dim templine As Object
        asMovieList = Nothing
        asMovieUrl = Nothing

        ' Restricts the search to the program tab, from the tabProgram div to the tabWay div, so
        ' film blocks elsewhere on the page are not picked up.
        moviehtml = Common.GetSubString(moviehtml, "<div id=""tabProgram"">", "<div id=""tabWay"">")

        Do
            ' Each pass cuts moviehtml down to the text after the next title-block marker, so the
            ' loop advances film by film. templine starts as Nothing, which compares unequal to
            ' "N/A", so the first pass always runs. The loop ends once the block comes back as
            ' "N/A", the not-found value checked throughout.
            moviehtml = Common.GetSubString(moviehtml, "<div style=""float:left; width:344px; padding-top:5px;"">", "")
            If Not (templine = "N/A") Then
                templine = Common.GetSubString(moviehtml, "", "</div")
                Dim titleline As Object = templine
                ' Titles are stored as plain text with tags and entities removed, while the link
                ' is read from the raw block.
                titleline = Common.StripAnyHTML(titleline).Trim ' Strip out the html tags.
                titleline = Common.CleanUpHtmlText(titleline)

                If Not (titleline = "N/A") Then
                    ReDim Preserve asMovieList(Common.UpBound(asMovieList, 1) + 1)
                    asMovieList(Common.UpBound(asMovieList, 1)) = titleline
                    ReDim Preserve asMovieUrl(Common.UpBound(asMovieUrl, 1) + 1)
                    asMovieUrl(Common.UpBound(asMovieUrl, 1)) = Common.GetSubString(templine, "<a href=""", """>").Trim
                End If
            End If
        Loop While Not (templine = "N/A")
    End Sub

    Private Function GetMovieTimes(ByVal moviehtml As String, ByVal title As String) As String
        Dim movietimes As String

        ' The times follow the title in the raw page. A linked title is looked for with "</a>"
        ' after it, and an unlinked one is tried with "</b>". The first div after the title holds
        ' the times.
        movietimes = Common.GetSubString(moviehtml, title & "</a>", "")

        If movietimes = "N/A" Then
            movietimes = Common.GetSubString(moviehtml, title & "</b>", "")
        End If

        movietimes = Common.GetSubString(movietimes, "<div", "</div")
        If Not (movietimes = "") And Not (movietimes = "N/A") Then
            'Strip any HTML code.
            movietimes = "<div" & movietimes
            movietimes = Common.StripAnyHTML(movietimes)
            movietimes = Common.RemoveExtraSpaces(movietimes) 'Remove Extra spaces. 
            Return movietimes
        Else
            Return ""
        End If
    End Function

    Private Sub GetMoreMovieData(ByVal filepath As String, ByVal url As String)
        Dim moviehtml As String
        Dim subhtml As Object
        Dim starringlist As String
        Dim runtime As String
        Dim releasedate As String
        Dim moviegenre As String
        Dim templine As Object
        Dim trailersrc As Object

        moviehtml = Common.ReadTextFileCodePage(filepath, "ISO-8859-1") 'Read File and place results into moviehtml.
        moviehtml = Replace(moviehtml, vbCr, "") 'replace the carrige returns and line feeds from moviehtml.
        moviehtml = Replace(moviehtml, vbLf, "")

        subhtml = moviehtml

        ' Text inside the parentheses of the first standardsmall span is added as an alias of the
        ' title.
        templine = Common.GetSubString(subhtml, "<span class=""standardsmall"">(", ")</span")
        If Not templine = "N/A" Then
            templine = Common.StripAnyHTML(templine)
            templine = Common.CleanUpHtmlText(templine).Trim
            oMediaLibrary.AddMediaAlias(sTitle, templine)
        End If

        ' An existing local jpg named after the cleaned title is used as is. Otherwise only the
        ' poster's src URL is stored; no image is downloaded here.
        If sDownloadPosters = True Then
            If Common.FileExists(sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg") = True Then
                'Do not download the poster.
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg")
            Else
                'Download the poster.
                'Find the linked poster address.
                templine = Common.GetSubString(subhtml, "<td width=""120"" style=""padding-right: 3px;"">", "</td>")
                If Not (templine = "N/A") Then
                    templine = Common.GetSubString(templine, "src=""", """")
                    oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, templine)
                End If
            End If
        End If

        templine = Common.GetSubString(subhtml, "<span style=""line-height: 15px;"">", "</span")
        If Not templine = "N/A" Then
            templine = Common.StripAnyHTML(templine)
            templine = Common.CleanUpHtmlText(templine).Trim
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, templine)
        End If

        ' Genre is the first strong element of the info table. Runtime and release date come from
        ' the plain text after its first line break.
        templine = Common.GetSubString(subhtml, "<table style=""border: none; width: 100%;"" cellpadding=""0"" cellspacing=""0"">", "</table")
        If Not (templine = "N/A") Then
            moviegenre = Common.GetSubString(templine, "<strong>", "</strong>")
            templine = Common.GetSubString(templine, "<br />", "</td>")
            templine = Common.StripAnyHTML(templine)
            templine = Common.CleanUpHtmlText(templine).Trim

            ' For text "X - Y - 95 min." the first cut gives "Y - 95 ". That still holds " - "
            ' past index 0, so the second cut leaves "95 ", and the stored value becomes "95
            ' min.".
            runtime = Common.GetSubString(templine, " - ", "min.")
            If runtime.IndexOf(" - ") > 0 Then
                runtime = Common.GetSubString(runtime, " - ", "")
            End If
            releasedate = Common.GetSubString(templine, "Start:", "").Trim

            If moviegenre <> "N/A" Then
                oMediaLibrary.AddMediaValue(sTitle, GENRE, moviegenre)
            End If
            If runtime <> "N/A" Then
                oMediaLibrary.AddMediaValue(sTitle, DURATION, runtime & "min.")
            End If
            If releasedate <> "N/A" Then
                oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, releasedate)
            End If
        End If

        'get the casting page

        If moviehtml.IndexOf("| Cast &amp;amp; Crew zum Film |") <= 0 Then
            'So, gotta make the url. Strip up to the last slash...
            Dim lastslash As Integer = url.LastIndexOf("/")
            ' The credits URL is formed by inserting "/credits" before the last path segment, so
            ' ".../film/123.html" becomes ".../film/credits/123.html". The page is fetched into a
            ' string without caching and replaces moviehtml. When no slash lies past index 0, the
            ' detail page stays in use.
            If lastslash > 0 Then
                Dim newcreditsurl As String = url.Substring(0, lastslash) + "/credits" + url.Substring(lastslash)
                moviehtml = Common.SaveWebPageToStringCodePage(newcreditsurl, "ISO-8859-1", False)
            End If
        End If

        starringlist = "" ' Start with an empty string to append to.
        subhtml = moviehtml
        ' Each pass moves to the next "<tr class=" row and skips rows containing a nested table.
        ' It keeps only the row's last cell as the actor name and joins the names with ", ". The
        ' loop stops when no further row is found.
        templine = Common.GetSubString(moviehtml, "<td colspan=""2"" class=""headlinewhite"">Cast<br />", "</table><br />")
        If Not (templine = "N/A") Then
            Do While Not (templine = "N/A")
                templine = Common.GetSubString(templine, "<tr class=", "")
                Dim cast As String
                cast = Common.GetSubString(templine, "", "</tr")
                If cast.IndexOf("<table") <= 0 Then
                    cast = Common.GetSubStringLastLast(cast, "<td", "</td>")
                    If Not cast = "N/A" Then
                        cast = Common.StripAnyHTML("<td" & cast)
                        cast = Common.CleanUpHtmlText(cast).Trim
                        starringlist = starringlist & cast & ", "
                    End If
                End If
            Loop
            If starringlist.EndsWith(", ") Then ' Strip off trailing comma and space(s)
                starringlist = starringlist.Substring(0, starringlist.Length - 2)
            End If
            ' Stored whenever the cast block exists, even if no row yielded a name, in which case
            ' the value is "".
            oMediaLibrary.AddMediaValue(sTitle, STARRING, starringlist)
        End If

        ' subhtml was set to the same page the cast came from, so the director is read from the
        ' credits page whenever one was fetched.
        templine = Common.GetSubString(subhtml, "Regie&nbsp;</td>", "</td></tr>")
        If Not (templine = "N/A") Then
            templine = Common.StripAnyHTML(templine)
            templine = Common.CleanUpHtmlText(templine).Trim
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, templine)
        End If

        'Get the trailer url
        'get the trailer page

        trailersrc = "N/A"
        ' The trailer page is built the same way with "/trailer". The check runs on moviehtml,
        ' which may already hold the credits page.
        If moviehtml.IndexOf("| Trailer zum Film |") <= 0 Then
            'So, gotta make the url. Strip up to the last slash...
            Dim lastslash As Integer = url.LastIndexOf("/")
            If lastslash > 0 Then
                Dim newtrailerurl As String = url.Substring(0, lastslash) + "/trailer" + url.Substring(lastslash)
                moviehtml = Common.SaveWebPageToStringCodePage(newtrailerurl, "ISO-8859-1", False)
            End If
        End If
        ' The first quoted string in the flashvars.initItemXML assignment is fetched as XML, and
        ' its first url element is taken as the trailer source. trailersrc stays "N/A" when the
        ' assignment is absent.
        templine = Common.GetSubString(moviehtml, "flashvars.initItemXML = ", ";")
        If Not (templine = "N/A") Then
            templine = Common.GetSubString(templine, """", """")
            Dim trailerxml As String = Common.SaveWebPageToString(templine, False)
            trailersrc = Common.GetSubString(trailerxml, "<url>", "</url>")
        End If

        If Not (trailersrc = "N/A") Then
            If sDownloadFile = True Then
                ' With downloads on, an existing .flv is reused. Otherwise the file is downloaded,
                ' and its presence afterwards alone decides between "Yes" and "No". With downloads
                ' off, the remote source URL itself is stored.
                If Common.FileExists(sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv") = True Then
                    'Do not download the trailer.
                    oMediaLibrary.AddMediaValue(sTitle, sTrailerMovieTag, sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv")
                    oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
                Else
                    'Download the trailer.
                    Common.SaveWebBinaryToFile(sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv", trailersrc)
                    If Common.FileExists(sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv") = True Then
                        oMediaLibrary.AddMediaValue(sTitle, sTrailerMovieTag, sTrailerFolderPath & Common.CleanUpFileName(sTitle) & ".flv")
                        oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
                    Else 'The file probably couldn't be downloaded because it isn't available, or another reason.
                        'Set trailer available to False.
                        oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "No")
                    End If
                End If
            Else
                'Do not download the trailer.
                'Enter the trailer address into the media library.
                oMediaLibrary.AddMediaValue(sTitle, sTrailerMovieTag, trailersrc)
                'Set trailer available to True.
                oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
            End If
        Else
            'Set trailer available to False.
            oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "No")
        End If
    End Sub

    ''' <summary>
    ''' Only per-movie pages ending in "-kg.tmp" match this pattern. The dated theater and program
    ''' files are removed by the theater list's Dispose, called here too.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        'Delete the TEMP_FILE_EXT temp files to cleanup the temp directory.
        Common.DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)
        oTheaterList.Dispose()
    End Sub

End Class

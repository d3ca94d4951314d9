' Collects one day's cinema listings for a city and feeds them into a media library. The theater
' list class below looks up the city id and the city's theater names through a web service. The
' main class then downloads the day's listing page and one page per movie, caches the combined
' HTML in a temp file per city and date, and parses showtimes and movie details out of it. The
' constructor must run first because it sets the city id and theater list that GetMovieData relies
' on. The current theater, title and movie list pass between methods through fields: GetMovieList
' and GetMovieTimes read sTheater, and GetMoreMovieData reads sTitle.
Option Explicit On

Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic

Public Class BioGuidenSweden
    Inherits BioGuiden_Sweden_Common_Declarations
    Implements IDisposable

    'Local constants
    Private Const DATE_VIEW_FORMAT As String = "dd.MM.yyyy"

    ''' <summary>
    ''' Tag names under which values are stored in the media library; MOVIE_TIMES is a per-location
    ''' tag and the rest are per-movie tags, all registered at the start of GetMovieData.
    ''' </summary>
    Private Const MOVIE_TIMES As String = "Times"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const DIRECTOR As String = "Director"
    Private Const GENRE As String = "Genre"
    Private Const STARRING As String = "Actors"
    Private Const DURATION As String = "Runtime"
    Private Const DISTRIBUTOR As String = "Distributor"
    Private Const RATING As String = "Rating"
    Private Const PLOT_OUTLINE As String = "PlotSummary"

    'Local variables
    Private DaysOfWeek() = New Object() {"Søndag", "Mandag", "Tirsdag", "Onsdag", "Torsdag", "Fredag", "Lørdag"}

    Dim oTheaterList As BioGuidenSwedenTheaterList
    Dim oMediaLibrary As MediaLibrary
    Dim oLogFile As LogFile
    Dim asValidTheaters() As String
    Dim sPosterImageTag As String
    Dim sPosterFolderPath As String
    Dim sDownloadPosters As Boolean
    ''' <summary>
    ''' Holds the titles that GetMovieList found for the current theater; sTitle and sTheater hold
    ''' the movie and theater being processed so the helper methods can read them without
    ''' parameters.
    ''' </summary>
    Dim asMovieList() As String
    Dim sTitle As String
    Dim sTheater As String

    ''' <summary>
    ''' Builds the theater list right away, so constructing this object already performs network
    ''' calls; the city location, target date, temp folder, city id and theater list it sets are
    ''' base-class fields that GetMovieData reads later.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal CityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        sCityLocation = CleanUpURL(CityLocation, False)
        asValidTheaters = ValidTheaters
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        'Get theater list
        oLogFile.AddEntry("[BioGuidenSweden] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        oTheaterList = New BioGuidenSwedenTheaterList(sCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList
        CityId = oTheaterList.GetCityID

        oLogFile.AddEntry("[BioGuidenSweden] Downloaded.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Registers the tags, then, when the city was found, makes sure a cached listings file exists
    ''' for the city and date, reads it back, and adds each showing movie and its times for every
    ''' theater that is in both the downloaded theater list and the caller's valid list.
    ''' </summary>
    Public Sub GetMovieData()
        Dim sListingsTXT As String = ""
        Dim sHTMLText As String
        Dim sMovieHTML As String
        Dim I As Integer
        Dim J As Integer

        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)

        If CityId <> "" Then
            ' The download runs only when no cache file exists for this city and date, so a second
            ' run for the same day reuses the stored HTML instead of fetching every movie page
            ' again.
            If FileExists(sTempFolderPath & THEATER_TEMP_NAME & CityId & "_" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) = False Then
                sHTMLText = SaveWebPageToStringUTF8("http://www.bioguiden.se/biorummet.aspx?cityid=" & CityId & "&date=" & Format(dTargetDate, DATE_FILE_FORMAT), True)

                Dim strStart As String = "<div class=""resultat clearfix"">"
                Dim strMovieName As String
                Dim strMovieLink As String
                Dim strMoviePage As String

                ' Each pass cuts the text so it starts right after the next result block marker;
                ' the loop ends when no further block is found and GetSubString yields "N/A".
                sHTMLText = GetSubString(sHTMLText, strStart, "")
                Do While sHTMLText <> "N/A"
                    'Get Movie Name
                    strMovieName = GetSubString(sHTMLText, "<a href=""#"" class=""toggle"">", "</a>").Trim
                    ' The "(digital)" suffix is dropped so a digital showing is filed under the
                    ' same title as the regular one.
                    If strMovieName.EndsWith("(digital)") = True Then
                        strMovieName = GetSubString(strMovieName, "", " (digital)")
                    End If
                    ' Moves past the link's opening so the movie page path sits at the start of
                    ' the text and ends at the next double quote.
                    sHTMLText = GetSubString(sHTMLText, "<li class=""fourth""><a href=""", "")

                    'Get Movie Link
                    strMovieLink = GetSubString(sHTMLText, "", """")
                    strMoviePage = SaveWebPageToStringUTF8("http://www.bioguiden.se/" & strMovieLink, True)

                    ' Each movie's gallery and overview sections are wrapped in Start and End
                    ' IXNEREL markers named after the title, which GetMovieList and the per-title
                    ' lookup below use to split the cache back into movies.
                    sListingsTXT &= "<!-- Start IXNEREL " & strMovieName & " -->" & vbCrLf
                    sListingsTXT &= GetSubString(strMoviePage, "<!-- begin imageGallery/Trailer -->", "<!-- end imageGallery -->")
                    sListingsTXT &= GetSubString(strMoviePage, "<!-- begin oversikt -->", "<!-- end oversikt -->")
                    sListingsTXT &= "<!-- End IXNEREL " & strMovieName & " -->" & vbCrLf

                    sHTMLText = GetSubString(sHTMLText, strStart, "")
                Loop

                WriteTextFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & CityId & "_" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, True, sListingsTXT)
            End If
            ' Line breaks are removed from the cached text, including the ones written after each
            ' marker, so the searches for markers, list items and labels also work across what
            ' were separate lines.
            sListingsTXT = ReadTextFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & CityId & "_" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
            sListingsTXT = Replace(Replace(sListingsTXT, vbCr, ""), vbLf, "")

            For I = 0 To UpBound(asTheaterList, 1)
                sTheater = asTheaterList(I)
                ' Only theaters named in the caller's valid list are processed; the movie list is
                ' rebuilt for each such theater because which titles it holds depends on sTheater.
                If ArraySearch(asValidTheaters, sTheater) > -1 Then
                    oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")
                    Call GetMovieList(sListingsTXT)
                    For J = 0 To UpBound(asMovieList, 1)
                        sTitle = asMovieList(J)
                        sMovieHTML = sListingsTXT
                        ' The marker is closed with " -->" so a longer title that starts with this one
                        ' is not matched.
                        sMovieHTML = GetSubString(sMovieHTML, "<!-- Start IXNEREL " & sTitle & " -->", "<!-- End IXNEREL")
                        ' An empty result means the movie has no showing at this theater on the
                        ' target date, so nothing is added for it.
                        Dim sMovieTimes As String = GetMovieTimes(sMovieHTML)

                        If sMovieTimes <> "" Then
                            ' The location key joins the formatted date and the day name from
                            ' DaysOfWeek, for example a Saturday target gives the date in
                            ' dd.MM.yyyy form followed by " - Lørdag".
                            oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                            oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, sMovieTimes)

                            oLogFile.AddEntry(vbTab & """" & sTitle & """")

                            ' Details are fetched only the first time a title is added, so a movie
                            ' showing at several theaters gets its detail values once.
                            If oMediaLibrary.MediaExists(sTitle) = False Then
                                oMediaLibrary.AddMedia(sTitle)
                                GetMoreMovieData(sMovieHTML)
                            End If
                        End If
                    Next
                End If
            Next

            'Dispose of the theater list
            oTheaterList.Dispose()
        End If

        oLogFile.AddEntry("[BioGuidenSweden] Completed.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Scans the marker-wrapped cache and keeps the titles whose block mentions the current theater
    ''' name with a space on each side; after each block the text is cut past its End marker so the
    ''' next pass finds the next one, and scanning stops when no Start marker remains.
    ''' </summary>
    Private Sub GetMovieList(ByVal moviehtml As String)
        Dim sStartTag As String
        Dim sMovieName As String
        Dim sContents As String

        ' Cleared first so titles from the previous theater do not carry over.
        asMovieList = Nothing

        Do
            sStartTag = "<!-- Start IXNEREL "
            sContents = GetSubString(moviehtml, sStartTag, "<!-- End IXNEREL")
            If sContents <> "N/A" Then
                ' The title is the text between the Start marker and its closing " -->".
                sMovieName = GetSubString(sContents, "", " -->")

                If sContents.IndexOf(" " & sTheater & " ") > 0 Then
                    ReDim Preserve asMovieList(UpBound(asMovieList, 1) + 1)
                    asMovieList(UpBound(asMovieList, 1)) = sMovieName
                End If

                'Find end of word
                moviehtml = GetSubString(moviehtml, "<!-- End IXNEREL", "")
            End If
        Loop Until sContents = "N/A"

    End Sub

    ''' <summary>
    ''' Limits the text to the showings panel, then walks its list items; an item counts when it
    ''' contains the theater name and the text between the first "&gt;" and the theater name starts
    ''' with the target date in yyyy-MM-dd form. The 10 date characters are dropped and the rest
    ''' trimmed, so a date followed by " 18:30 " contributes "18:30,". The last comma is removed at
    ''' the end, so "18:30,21:00," becomes "18:30,21:00"; no matching item gives "".
    ''' </summary>
    Private Function GetMovieTimes(ByVal moviehtml As String) As String
        Dim sMovieTimes As Object
        Dim sContents As String

        'Pull bill information
        'Start Positions
        moviehtml = GetSubString(moviehtml, "<span id=""Forestallningar_MovieListUpdatePanel"">", "</span")

        sMovieTimes = ""
        Do
            ' Each item runs from "<li" to the next " <"; afterwards the text is cut past "</li"
            ' so the next pass reads the next item.
            sContents = GetSubString(moviehtml, "<li", " <")
            If sContents <> "N/A" Then
                If sContents.IndexOf(sTheater) > 0 Then
                    sContents = GetSubString(sContents, ">", sTheater)
                    If sContents.StartsWith(Format(dTargetDate, "yyyy-MM-dd")) = True Then
                        sMovieTimes += sContents.Substring(10, sContents.Length - 10).Trim & ","
                    End If
                End If

                'Find end of word
                moviehtml = GetSubString(moviehtml, "</li", "")
            End If
        Loop Until sContents = "N/A"

        If sMovieTimes.EndsWith(",") = True Then
            sMovieTimes = sMovieTimes.Substring(0, sMovieTimes.Length - 1)
        End If


        Return sMovieTimes
    End Function

    ''' <summary>
    ''' Looks up each labeled field separately, always starting again from the full movie HTML, and
    ''' stores it under sTitle only when its label is found, so missing fields are simply left out.
    ''' </summary>
    Private Sub GetMoreMovieData(ByVal htmltext As String)
        Dim sTemp As String

        sTemp = htmltext
        ' The original title is stored as an alias of the movie rather than as a tag value.
        sTemp = GetSubString(sTemp, "<strong>Originaltitel</strong> -", "</li")
        If sTemp <> "N/A" Then
            oMediaLibrary.AddMediaAlias(sTitle, Trim(sTemp))
        End If

        sTemp = htmltext
        sTemp = GetSubString(sTemp, "Filminformation</h3>", "</p")
        If sTemp <> "N/A" Then
            ' The plot paragraph can contain markup, so HTML is stripped before storing.
            sTemp = StripAnyHTML(sTemp)
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, Trim(sTemp))
        End If

        sTemp = htmltext
        sTemp = GetSubString(sTemp, "<strong>Premiärdatum</strong> -", "</li")
        If sTemp <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Trim(sTemp))
        End If

        sTemp = htmltext
        sTemp = GetSubString(sTemp, "<strong>Regi</strong> -", "</li")
        If sTemp <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Trim(sTemp))
        End If


        sTemp = htmltext
        sTemp = GetSubString(sTemp, "<strong>Genre</strong> -", "</li")
        If sTemp <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, GENRE, Trim(sTemp))
        End If

        sTemp = htmltext
        sTemp = GetSubString(sTemp, "I rollerna:</strong><br />", "</p")
        If sTemp <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, STARRING, Trim(sTemp))
        End If

        sTemp = htmltext
        ' The search ends at "min</li", which cuts off the unit; it is added back after trimming,
        ' so " 120 " becomes "120 min".
        sTemp = GetSubString(sTemp, "<strong>Speltid</strong> -", "min</li")
        If sTemp <> "N/A" Then
            sTemp = Trim(sTemp) + " min"
            oMediaLibrary.AddMediaValue(sTitle, DURATION, sTemp)
        End If

        sTemp = htmltext
        sTemp = GetSubString(sTemp, "<strong>Distributör</strong> -", "</li")
        If sTemp <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Trim(sTemp))
        End If

        sTemp = htmltext
        sTemp = GetSubString(sTemp, "<strong>Från</strong>", "</li")
        If sTemp <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, RATING, Trim(sTemp))
        End If

    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose

        'Do Common Temp Files first
        DeleteFileSpec(sTempFolderPath & "*-filmweb.tmp")

    End Sub

End Class

''' <summary>
''' Finds the city's id and theater names through the BioguidenSvc web service as soon as it is
''' constructed; GetTheaterList and GetCityID hand the results to the main class, and Dispose
''' deletes matching temp files.
''' </summary>
Public Class BioGuidenSwedenTheaterList
    Inherits BioGuiden_Sweden_Common_Declarations
    Implements IDisposable

    Public Sub New(ByVal CityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
        sCityLocation = CleanUpURL(CityLocation, False)
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        CreateTheaterList()

    End Sub

    Private Sub CreateTheaterList()
        Dim oBioGuiden As New BioguidenSvc.BioGuiden
        Dim oCities() As BioguidenSvc.CascadingDropDownNameValue
        Dim oCity As BioguidenSvc.CascadingDropDownNameValue
        Dim asTheaters() As String
        Dim sTheater As String
        Dim sClippedTheater As String

        'Clean up location to match Bioguiden
        sCityLocation = CleanUpHTMLURL(sCityLocation)
        ' The service lists this city as "Stockholm City", so the name is mapped to that for the
        ' id lookup and mapped back to "Stockholm" afterward because theater names end with the
        ' plain city name.
        If sCityLocation.ToLower() = "stockholm" Then
            sCityLocation = "Stockholm City"
        End If

        oCities = oBioGuiden.GetCities("", "")
        ' Matching is case-insensitive and stops at the first city with the same name; if none
        ' matches, CityId stays "" and no theaters are collected.
        CityId = ""
        For Each oCity In oCities
            If sCityLocation.ToLower = oCity.name.ToLower Then
                CityId = oCity.value
                Exit For
            End If
        Next

        If CityId <> "" Then
            'Clean up the city location for the list
            If sCityLocation.ToLower = "stockholm city" Then
                sCityLocation = "Stockholm"
            End If

            asTheaters = oBioGuiden.GetTheatreList("", 5000, "")
            For Each sTheater In asTheaters
                ' A theater is kept only when its name ends with the city name, and it is cut at "
                ' i " so only the theater part remains; a name already in the list is skipped, so
                ' each theater appears once.
                If sTheater.ToLower.EndsWith(sCityLocation.ToLower) Then
                    sClippedTheater = GetSubStringFirstLast(sTheater, "", " i ")
                    If Not asTheaterList Is Nothing Then
                        If ArraySearch(asTheaterList, sClippedTheater) >= 0 Then Continue For
                    End If
                    ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                    asTheaterList(UpBound(asTheaterList, 1)) = sClippedTheater
                End If
            Next
        End If
    End Sub

    Public Function GetTheaterList() As String()
        Return asTheaterList
    End Function

    Public Function GetCityID() As String
        Return CityId
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        DeleteFileSpec(sTempFolderPath & "BioGuidenSweden-*.tmp")
    End Sub
End Class

''' <summary>
''' Fills a MediaLibrary with one day's cinema programme for the chosen theaters of a city. The
''' constructor builds a FilmwebNorwayTheaterList, which saves the programme page in the temp folder
''' and supplies the theater names. GetMovieData then reads that same saved file, walks the rows of
''' each valid theater for titles and show times, and reads each new title's info page once for its
''' details. The fields sTheater and sTitle carry the current theater and movie between the private
''' helpers, so they must be set before GetMovieTimes, GetMovieLink or GetMoreMovieData runs.
''' </summary>
Public Class FilmwebNorway
    Inherits Filmweb_Norway_Common_Declarations
    Implements IDisposable

    'Filmweb Norway definitions
    Private Const DATE_VIEW_FORMAT As String = "dd.MM.yyyy"
    Private Const MOVIE_TIMES As String = "Times"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const DIRECTOR As String = "Director"
    Private Const GENRE As String = "Genre"
    Private Const STARRING As String = "Actors"
    Private Const DURATION As String = "Runtime"
    Private Const DISTRIBUTOR As String = "Distributor"
    Private Const RATING As String = "Rating"

    'Norwegian names of the week days, Sunday first
    Private DaysOfWeek As Object() = {"Søndag", "Mandag", "Tirsdag", "Onsdag", "Torsdag", "Fredag", "Lørdag"}

    Private oTheaterList As FilmwebNorwayTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    Private asValidTheaters() As String
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    ''' <summary>
    ''' Despite the prefix, this holds a Boolean that only decides whether a poster value is
    ''' recorded; no image is fetched in this class.
    ''' </summary>
    Private sDownloadPosters As Boolean
    Private asMovieList() As String
    Private sTitle As String
    Private sTheater As String

#Region " Public Methods "

    '-----------------------------------------------------------------------
    Public Sub New( _
        ByRef newMediaLibrary As MediaLibrary, _
        ByRef newLogFile As LogFile, _
        ByVal CityLocation As String, _
        ByVal ValidTheaters() As String, _
        ByVal TargetDate As Date, _
        ByVal PosterImageTag As String, _
        ByVal TempFolderPath As String, _
        ByVal PosterFolderPath As String, _
        ByVal DownloadPosters As Boolean)
        'This is the class constructor()
        '-------------------------------------------------------------------

        'Save parameters in memory for later use.
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        ' The theater list matches the city as written after ", " in each theater name.
        sCityLocation = CityLocation
        asValidTheaters = ValidTheaters
        dTargetDate = TargetDate
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters

        'Gather the theater list for the target date
        oLogFile.AddEntry("[FilmwebNorway] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        ' Building the theater list is what saves the programme page that GetMovieData reads
        ' later, so the constructor must finish before that call.
        oTheaterList = New FilmwebNorwayTheaterList(sCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList()
        oLogFile.AddEntry("[FilmwebNorway] Downloaded.")
        oLogFile.AddEntry("")
        'End of NEW()
    End Sub

    Public Sub GetMovieData()
        'Fill the media library with the movies, show times
        '  and movie details of every valid theater.
        '-------------------------------------------------------------------
        Dim tempFilePath As String
        ' The path is built from the same name, date format and extension as the theater list
        ' uses, so it opens the programme page already on disk.
        Dim sHTML As String = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        ' Line breaks are removed so that start and end markers which span several lines in the
        ' page can still be matched.
        sHTML = Replace(sHTML, vbCr, "")
        sHTML = Replace(sHTML, vbLf, "")

        'Register the tags used by this source
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(RATING)

        Dim iMovie As Integer
        Dim sMovieLink, sTheaterHTML As String
        Dim iTheater As Integer

        For iTheater = 0 To UpBound(asTheaterList, 1)
            sTheater = asTheaterList(iTheater)
            ' ArraySearch returning -1 means not found, so only theaters named in the configured
            ' list are processed.
            If ArraySearch(asValidTheaters, sTheater) > -1 Then
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                'Cut out the program of the target date
                sTheaterHTML = sHTML
                sTheaterHTML = GetSubString(sTheaterHTML, Format(dTargetDate, DATE_VIEW_FORMAT), "")
                sTheaterHTML = GetSubString(sTheaterHTML, "FILMTITTEL", "</table")
                ' The result lands in the shared asMovieList field, which the loop below reads.
                GetMovieList(sTheaterHTML)

                For iMovie = 0 To UpBound(asMovieList, 1)
                    sTitle = asMovieList(iMovie)
                    ' The day label combines the date and the weekday name, for example
                    ' "dd.MM.yyyy - Fredag". The location entry is added before its Times value
                    ' under the same theater, label and title.
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sTheaterHTML))
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    'Gather the movie details only once
                    If Not oMediaLibrary.MediaExists(sTitle) Then
                        oMediaLibrary.AddMedia(sTitle)
                        sMovieLink = GetMovieLink(sTheaterHTML)
                        ' The code uses "N/A" as its not-found value; without a link no detail
                        ' page is read.
                        If sMovieLink <> "N/A" Then
                            ' A saved detail page is reused when present, so a rerun does not
                            ' download it again.
                            tempFilePath = sTempFolderPath & CleanUpFileName(sTitle) & TEMP_FILE_EXT
                            If Not FileExists(tempFilePath) Then
                                SaveWebPageToFile_XML2(tempFilePath, sMovieLink, True)
                            End If
                            GetMoreMovieData(tempFilePath)
                        End If
                    End If
                Next
            End If
        Next

        oTheaterList.Dispose()
        oLogFile.AddEntry("[FilmwebNorway] Completed.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Files matching "*-filmweb.tmp" in the temp folder are removed, and the theater list's
    ''' Dispose removes the programme page.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        'This is the class destructor
        'Delete all temporary files in temp folder.
        '-------------------------------------------------------------------
        DeleteFileSpec(sTempFolderPath & "*-filmweb.tmp")
        oTheaterList.Dispose()
    End Sub

#End Region

#Region " Private Methods "

    '-----------------------------------------------------------------------
    Private Sub GetMovieList(ByVal moviehtml As String)
        'Build the list of movie titles shown at the current theater.
        '-------------------------------------------------------------------
        asMovieList = Nothing
        Dim sMovie As Object
        Do
            ' Each pass takes the text before the next cell that starts with the current theater's
            ' name, and then moves past that text and its marker. For example, for "AB<td>Kino X
            ' rest", with chunk "AB" at position 1 and a 10-character marker, Mid starts at 1+2+10
            ' = 13 and leaves " rest".
            Dim sMarker As Object = "<td>" & sTheater
            sMovie = GetSubString(moviehtml, "", sMarker)
            If sMovie <> "N/A" Then
                moviehtml = Mid(moviehtml, InStr(moviehtml, sMovie) + Len(sMovie) + Len(sMarker))
            End If
            ' The last info link in the chunk is the title of the row that leads into this
            ' theater's cell.
            sMovie = GetSubStringLastFirst(sMovie, "InfoLinkWithMovieTitle(""", """")
            If sMovie <> "N/A" Then
                ReDim Preserve asMovieList(UpBound(asMovieList, 1) + 1)
                asMovieList(UpBound(asMovieList, 1)) = sMovie
            End If
        Loop While sMovie <> "N/A"
    End Sub

    Private Function GetMovieTimes(ByVal moviehtml As String) As String
        'Gather the show times of the current movie at the current theater.
        '-------------------------------------------------------------------
        Dim sTime, sChunk As Object
        Dim sTimes As Object = ""
        Do
            ' This repeats the row walk of GetMovieList, but it only collects times when a row's
            ' title equals sTitle.
            Dim sMarker As Object = "<td>" & sTheater
            sChunk = GetSubString(moviehtml, "", sMarker)
            If sChunk <> "N/A" Then
                moviehtml = Mid(moviehtml, InStr(moviehtml, sChunk) + Len(sChunk) + Len(sMarker))
            End If
            sChunk = GetSubStringLastFirst(sChunk, "InfoLinkWithMovieTitle(""", """")
            If sChunk = sTitle Then
                ' The times are read from the text after the matched theater cell, up to the end
                ' of its table row.
                sChunk = GetSubString(moviehtml, "", "</tr")
                sMarker = "BuyLinkWithTime("""
                While InStr(sChunk, sMarker) > 0
                    sTime = GetSubString(sChunk, sMarker, """")
                    ' Removing the marker together with the time lets the While loop move on to
                    ' the next BuyLinkWithTime. It also drops any repeat of the same time in that
                    ' row.
                    sChunk = Replace(sChunk, sMarker & sTime, "")
                    sTimes = sTimes & sTime & ", "
                End While
            End If
        Loop While sChunk <> "N/A"

        'Remove the trailing separator
        If Right(sTimes, 2) = ", " Then
            ' For example, "18:00, 21:00, " becomes "18:00, 21:00". When no times are found, the
            ' result is an empty string.
            sTimes = GetSubStringFirstLast(sTimes, "", ", ")
        End If
        Return sTimes
    End Function

    Private Function GetMovieLink(ByVal moviehtml As String) As String
        'Find the link to the movie information page.
        '-------------------------------------------------------------------
        Dim sLink As Object = moviehtml
        ' Only the first info link with exactly this title is used.
        sLink = GetSubString(sLink, "InfoLinkWithMovieTitle(""" & sTitle & """", """)")
        Dim sPrefix As Object = "http://"
        sLink = GetSubString(sLink, sPrefix, "")
        If sLink <> "N/A" Then
            sLink = sPrefix & sLink
        End If
        Return sLink
    End Function

    Private Sub GetMoreMovieData(ByVal filepath As String)
        'Gather the movie details from the movie information page.
        '-------------------------------------------------------------------
        Dim sHTML As Object = ReadTextFile(filepath)
        sHTML = Replace(sHTML, vbCr, "")
        sHTML = Replace(sHTML, vbLf, "")
        Dim sValue As Object

        'Poster
        If sDownloadPosters Then
            ' An existing local poster named after the cleaned title takes priority over the
            ' address found in the page.
            If FileExists(sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg") Then
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg")
            Else
                sValue = sHTML
                sValue = GetSubString(sValue, "filmplakat", "")
                Dim sMarker As Object = ".jpg"
                ' The ".jpg" ending is appended again after the cut, so the address keeps its
                ' extension.
                sValue = GetSubString(sValue, "", sMarker & """") & sMarker
                sMarker = "http://"
                sValue = GetSubStringLastFirst(sValue, "src=""" & sMarker, "")
                If sValue <> "N/A" Then
                    sValue = sMarker & sValue
                    oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sValue)
                End If
            End If
        End If

        'Original title
        sValue = sHTML
        ' Each detail search starts again from the full page because the previous search replaced
        ' sValue. When a label is missing, its tag is left unset.
        sValue = GetSubString(sValue, ">Originaltittel: ", "</")
        If sValue <> "N/A" Then
            sValue = StripAnyHTML(sValue)
            ' The original title is stored as an alias of the Norwegian title, not as a tag value.
            oMediaLibrary.AddMediaAlias(sTitle, sValue)
        End If

        'Release date
        sValue = sHTML
        sValue = GetSubString(sValue, ">Premieredato:", "</")
        If sValue <> "N/A" Then
            ' Tabs are removed before trimming because the date text can contain them around the
            ' value.
            sValue = Replace(sValue, vbTab, "")
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Trim(sValue))
        End If

        'Director
        sValue = sHTML
        sValue = GetSubString(sValue, "Regi:</b>", "<br")
        If sValue <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Trim(sValue))
        End If

        'Genre
        sValue = sHTML
        sValue = GetSubString(sValue, "Genre:</b>", "<br")
        If sValue <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, GENRE, Trim(sValue))
        End If

        'Actors
        sValue = sHTML
        ' The actor list ends at the next tag of any kind, not only at "<br".
        sValue = GetSubString(sValue, "Skuespillere:</b>", "<")
        If sValue <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, STARRING, Trim(sValue))
        End If

        'Runtime
        sValue = sHTML
        sValue = GetSubString(sValue, "Lengde:</b>", "<br")
        If sValue <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, DURATION, Trim(sValue))
        End If

        'Distributor
        sValue = sHTML
        sValue = GetSubString(sValue, "Distribusjon:</b>", "<br")
        If sValue <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Trim(sValue))
        End If

        'Rating
        sValue = sHTML
        sValue = GetSubString(sValue, "Sensur:</b>", "<br")
        If sValue <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, RATING, Trim(sValue))
        End If
    End Sub

#End Region

End Class

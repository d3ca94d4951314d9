''' <summary>
''' Fills the shared MediaLibrary with one city's cinebel.be showtimes. GetMovieData registers the
''' tag names, sets the last day to keep from NumDays, fetches the all-theaters list into the temp
''' folder when it is missing and, for each theater whose city cell contains the city name and whose
''' name is in the valid-theater array, calls GetMovieDetails with its link. GetMovieDetails fetches
''' that theater's page, cached per city, theater and day, and passes each film's table to GetTimes,
''' which packs each row as date|times|features. Each kept showing is filed under theater, date and
''' title with its times and notes.
''' </summary>
Public Class CinebelBE
    Inherits Cinebel_BE_Common_Declarations
    Implements IDisposable

    ''' <summary>
    ''' Key format for the date part of each showing. Every AddLocation and AddLocationValue call
    ''' for one showing must format the date the same way, or the values land under another key. In
    ''' .NET custom formats the slash becomes the culture's date separator.
    ''' </summary>
    Private Const DATE_VIEW_FORMAT As String = "MM/dd/yyyy"
    Private Const MOVIE_TIMES As String = "Times"
    Private Const INFO As String = "Info"
    Private Const STARRING As String = "Actors"
    Private Const RATING As String = "Rating"
    Private Const DIRECTOR As String = "Director"
    Private Const DISTRIBUTOR As String = "Distributor"
    Private Const DURATION As String = "Runtime"
    Private Const GENRE As String = "Genre"
    Private Const MOVIEALIAS As String = "alias"

    ''' <summary>
    ''' Supplied by the caller and shared by reference; every result goes here, and this class never
    ''' disposes it.
    ''' </summary>
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    ''' <summary>
    ''' A theater is read only when ArraySearch finds its link text in this array, after the city
    ''' test passes.
    ''' </summary>
    Private asValidTheaters() As String

    Private asMovieList() As String
    Private sTitle As String
    Private sTheater As String

    ''' <summary>
    ''' Only stores settings; nothing is fetched until GetMovieData is called, and both it and
    ''' GetMovieDetails read the location, day count and temp folder set here.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TempFolderPath As String, ByVal NumDays As String)

        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        ' This cleaned form names the per-city temp file. The city column is matched against the
        ' name as written.
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation, False)
        sCityName = PostalOrCityLocation
        ' Kept as text and read with Val wherever a cutoff is needed, so non-numeric text counts
        ' as zero days.
        sNumDays = NumDays
        asValidTheaters = ValidTheaters
        sTempFolderPath = TempFolderPath

    End Sub

    ''' <summary>
    ''' Call after the constructor. Registers the tags, logs the cutoff, then drives GetMovieDetails
    ''' for each matching theater; the old-layout pass below runs only when blnUseOldLayout is True.
    ''' </summary>
    Public Sub GetMovieData()

        Dim blnUseOldLayout As Boolean = False
        Dim strPageURL As String
        Dim strTempFile As String
        Dim intTempFileLength As Long
        Dim lngTempFilePos1 As Long
        Dim lngTempFilePos2 As Long
        Dim strTempTheaterList As String
        Dim strTempMovieDateList As String
        Dim strTempMovieList As String
        Dim strTheaters As String
        Dim strMovies As String
        Dim strMovieInfo1 As String
        Dim strMovieInfo2 As String
        Dim strMovieTimes As String
        Dim strFieldDelimeter As String
        Dim strItemDelimeter As String
        Dim intPercentageComplete As Integer

        Dim dTargetDate As Date
        Dim dDateInFile As Date

        Dim strLocationTitle As String
        Dim strMovieAlias As String

        '********************************************************

        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddLocationTag(INFO)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(MOVIEALIAS)

        '********************************************************

        oLogFile.AddEntry("[CinebelBE] Creating Movie List for """ & sPostalOrCityLocation & """ (" & sNumDays & " days)...")

        '********************************************************
        'determine the last date to include
        '********************************************************

        dTargetDate = DateAdd(DateInterval.Day, Val(sNumDays) - 1, Now)

        ' The cutoff keeps the current time of day, while showing dates are midnights. With
        ' NumDays of 1 the cutoff is now, so today's showings pass and tomorrow's don't; with 3 it
        ' is two days ahead; with 0 it is yesterday and even today is dropped. No lower bound is
        ' applied.
        oLogFile.AddEntry("[CinebelBE] Cutoff date = " & Format(dTargetDate, "yyyy-MM-dd"))

        '********************************************************

        strTempFile = sTempFolderPath & "CinebelBE-TheaterList.tmp"
        strPageURL = "http://www.cinebel.be/nl/film/alle-bioscopen/?order=1&orderBy=city"
        ' The list file name carries no city or date, so once fetched it is reused for every city
        ' and day until it is deleted.
        If Not FileExists(strTempFile) Then
            SaveWebPageToFile(strTempFile, strPageURL, True)
        End If

        '********************************************************

        strFieldDelimeter = "<td class=""theatre""><a"

        ' A failed download leaves no file, and the method then only writes its log lines.
        If FileExists(strTempFile) Then
            strTempTheaterList = ReadTextFileUTF8(strTempFile)
            If InStr(strTempTheaterList, strFieldDelimeter) > 0 Then
                Do
                    ' Moves past one theater cell per pass; the href, name and city below are all
                    ' read from the text after that cell's opening.
                    strTempTheaterList = GetSubString(strTempTheaterList, strFieldDelimeter, "")
                    strPageURL = GetSubString(strTempTheaterList, "href=""", """")
                    strTheaters = GetSubString(strTempTheaterList, ">", "</a")
                    ' The city is the text of the cell after the link's cell. The city filter
                    ' compares against it case-insensitively and as a substring. So a location of
                    ' "gent" matches any title containing "Gent".
                    strLocationTitle = GetSubString(GetSubString(strTempTheaterList, "<td", ""), ">", "<")
                    If InStr(LCase(strLocationTitle), LCase(sCityName)) > 0 Then
                        ' Both tests must pass: a theater listed in the array but in another city
                        ' is skipped.
                        If ArraySearch(asValidTheaters, strTheaters) > -1 Then
                            GetMovieDetails(strPageURL, strTheaters, sPostalOrCityLocation)
                        End If
                    End If

                    ' Advancing past the link end keeps the next pass from finding this same cell
                    ' again; the loop stops when no theater cell follows.
                    strTempTheaterList = GetSubString(strTempTheaterList, "</a", "")
                Loop While InStr(strTempTheaterList, strFieldDelimeter) <> 0
            End If
        End If
        ' Second pass over the same cached list, run only when blnUseOldLayout is set. It cuts the
        ' page into one chunk per theater delimiter and reads films and dated rows from each
        ' chunk.
        If blnUseOldLayout And FileExists(strTempFile) Then
            strTempTheaterList = ReadTextFileUTF8(strTempFile)
            intTempFileLength = Len(strTempTheaterList)

            If InStr(strTempTheaterList, strFieldDelimeter) > 0 Then
                Do
                    lngTempFilePos1 = InStr(strTempTheaterList, strFieldDelimeter)
                    If lngTempFilePos1 = 0 Then
                        Exit Do
                    End If

                    lngTempFilePos2 = InStr(CInt(lngTempFilePos1 + 1), strTempTheaterList, strFieldDelimeter)
                    If lngTempFilePos2 = 0 Then
                        ' The last theater takes the rest of the page and empties the list, so the
                        ' next pass exits at the check above.
                        strTempMovieDateList = Mid(strTempTheaterList, lngTempFilePos1)
                        strTempTheaterList = ""
                    Else
                        strTempMovieDateList = Mid(strTempTheaterList, lngTempFilePos1, lngTempFilePos2 - 1 - lngTempFilePos1)
                        strTempTheaterList = Mid(strTempTheaterList, lngTempFilePos2)
                    End If

                    strTheaters = GetSubString(strTempMovieDateList, ">", "</A")
                    strTempMovieDateList = GetSubString(strTempMovieDateList, "</A", "")
                    intPercentageComplete = PercentComplete(intTempFileLength - Len(strTempTheaterList), intTempFileLength, 0, 0)

                    If ArraySearch(asValidTheaters, strTheaters) > -1 Then
                        strTheaters = Replace(strTheaters, "?", "")

                        oLogFile.AddEntry("[CinebelBE] Found theater """ & strTheaters & """...")

                        Do
                            strItemDelimeter = "<a href=""film.asp?Code_film="
                            lngTempFilePos1 = InStr(strTempMovieDateList, strItemDelimeter)
                            If lngTempFilePos1 = 0 Then
                                Exit Do
                            End If

                            lngTempFilePos2 = InStr(CInt(lngTempFilePos1 + 1), strTempMovieDateList, strItemDelimeter)
                            If lngTempFilePos2 = 0 Then
                                strTempMovieList = Mid(strTempMovieDateList, lngTempFilePos1)
                                strTempMovieDateList = ""
                            Else
                                strTempMovieList = Mid(strTempMovieDateList, lngTempFilePos1, lngTempFilePos2 - 1 - lngTempFilePos1)
                                strTempMovieDateList = Mid(strTempMovieDateList, lngTempFilePos2)
                            End If

                            strMovies = GetSubString(strTempMovieList, ">", "</a")
                            strTempMovieList = GetSubString(strTempMovieList, "</a", "")

                            If InStr(strMovies, "<") <> 0 Then
                                strMovies = GetSubString(strMovies, ">", "<")
                            End If

                            If strMovies <> "N/A" Then
                                oLogFile.AddEntry("[CinebelBE]   Found movie """ & strMovies & """...")

                                ' One pass per dated row: the critique cell holds the date, the
                                ' ptexte cell the notes and the cell after it the times; the loop
                                ' ends when no critique cell is left.
                                Do
                                    strItemDelimeter = "<td class=""critique"" valign=""top"" width=""50"">"
                                    If InStr(strTempMovieList, strItemDelimeter) = 0 Then
                                        Exit Do
                                    End If

                                    strTempMovieList = GetSubString(strTempMovieList, strItemDelimeter, "")
                                    strMovieInfo1 = GetSubString(strTempMovieList, "", "</td>")
                                    ' Line breaks and spaces are stripped so the day starts at the
                                    ' first character for the date parse below.
                                    strMovieInfo1 = Replace(strMovieInfo1, vbLf, "")
                                    strMovieInfo1 = Replace(strMovieInfo1, vbCr, "")
                                    strMovieInfo1 = Replace(strMovieInfo1, " ", "")
                                    strTempMovieList = GetSubString(strTempMovieList, "</td>", "")

                                    strItemDelimeter = "<td class=""ptexte"" valign=""top"" width=""120"">"
                                    strTempMovieList = GetSubString(strTempMovieList, strItemDelimeter, "")
                                    strMovieInfo2 = GetSubString(strTempMovieList, "", "</td>")
                                    strTempMovieList = GetSubString(strTempMovieList, "</td>", "")

                                    strMovieTimes = GetSubString(strTempMovieList, ">", "</td>")
                                    strTempMovieList = GetSubString(strTempMovieList, "</td>", "")

                                    ' The day comes from characters 1-2 and the month from 4-5,
                                    ' skipping the separator at 3; the year always comes from the
                                    ' clock, not from the page.
                                    dDateInFile = DateSerial(Year(Now()), Val(Mid(strMovieInfo1, 4, 2)), Val(Left(strMovieInfo1, 2)))

                                    If dDateInFile <= dTargetDate Then
                                        strMovieAlias = fstrGetMovieAlias(strMovies)

                                        oMediaLibrary.AddLocation(strTheaters, Format(dDateInFile, DATE_VIEW_FORMAT), strMovies)
                                        oMediaLibrary.AddLocationValue(strTheaters, Format(dDateInFile, DATE_VIEW_FORMAT), strMovies, MOVIE_TIMES, strMovieTimes)
                                        oMediaLibrary.AddLocationValue(strTheaters, Format(dDateInFile, DATE_VIEW_FORMAT), strMovies, INFO, strMovieInfo2)

                                        ' Media is added once per title, so an alias is stored
                                        ' only with the first kept row of that title.
                                        If oMediaLibrary.MediaExists(strMovies) = False Then
                                            oMediaLibrary.AddMedia(strMovies)

                                            If strMovieAlias <> "" Then
                                                oMediaLibrary.AddMediaValue(strMovies, MOVIEALIAS, strMovieAlias)
                                            End If
                                        End If
                                    End If
                                Loop
                            End If
                        Loop
                    Else
                        oLogFile.AddEntry("[CinebelBE] Skipping theater """ & strTheaters & """...")
                    End If
                Loop
            End If
        End If

        oLogFile.AddEntry("[CinebelBE] Completed.")
        oLogFile.AddEntry("")

        '*****************************************************
    End Sub

    ''' <summary>
    ''' Downloads one theater page, reusing today's cached copy while present, and adds each film's
    ''' dated times and notes under pstrTheater.
    ''' </summary>
    Public Sub GetMovieDetails(ByVal pstrURL As String, ByVal pstrTheater As String, ByVal pstrCity As String)
        Dim strPageURL As String
        Dim strTempFile As String
        Dim strTempFileData As String
        Dim strMovieTitle As String
        Dim strMovieTimesHTML As String
        Dim strMovieTimes As String
        Dim strMovieInfo As String
        Dim lngIndex As Long
        Dim parrTimes() As String
        Dim arrTimeInfo() As String
        Dim dDateNum As Date

        strPageURL = "http://www.cinebel.be" & pstrURL

        ' Tabs and line feeds in the href are removed; carriage returns are left as they are.
        strPageURL = Replace(strPageURL, vbTab, "")
        strPageURL = Replace(strPageURL, vbLf, "")

        ' The cache file is named from the city, the cleaned theater name and today's date, so a
        ' page is fetched at most once per theater per day and an earlier day's file is never
        ' read.
        strTempFile = sTempFolderPath & pstrCity & "-" & CleanUpFileName(pstrTheater) & "-" & Format(Today, DATE_FILE_FORMAT) & TEMP_FILE_EXT

        '*****************************************************

        If Not FileExists(strTempFile) Then
            SaveWebPageToFile(strTempFile, strPageURL, True)
        End If

        If Not FileExists(strTempFile) Then
            Exit Sub
        End If

        '**********************************************************************

        strTempFileData = ReadTextFileUTF8(strTempFile)

        strTempFileData = GetSubString(strTempFileData, "<p id=""theatre_intro"" class=""top_Separation"">", "")

        Do
            ' Each pass consumes one film block; the loop ends only when GetSubString returns
            ' "N/A".
            strTempFileData = GetSubString(strTempFileData, "<div id=""movieID_", "")

            If strTempFileData = "N/A" Then
                Exit Do
            End If

            strTempFileData = GetSubString(strTempFileData, "<a id=""anchor", "")
            strMovieTitle = Trim(GetSubString(strTempFileData, ">", "<"))

            ' The title is the anchor's text; fstrTrim turns leftover tabs and line feeds into
            ' spaces, and the second Trim removes those at the ends.
            strMovieTitle = fstrTrim(strMovieTitle)
            strMovieTitle = Trim(strMovieTitle)

            strMovieTimesHTML = GetSubString(strTempFileData, "<table", "</table>")
            GetTimes(strMovieTimesHTML, parrTimes)
            ' An empty schedule gives bounds 0 to -1, so the loop body doesn't run.
            For lngIndex = LBound(parrTimes) To UBound(parrTimes)
                arrTimeInfo = Split(parrTimes(lngIndex), "|")
                ' Field 0 is read as four year digits, two month digits and two day digits, the
                ' layout GetTimes gives it; fields 1 and 2 are the times and the notes.
                dDateNum = DateSerial(Val(Left(arrTimeInfo(0), 4)), Val(Mid(arrTimeInfo(0), 5, 2)), Val(Mid(arrTimeInfo(0), 7, 2)))
                ' Showings after the NumDays cutoff (see GetMovieData) are not stored.
                If dDateNum > DateAdd(DateInterval.Day, Val(sNumDays) - 1, Now) Then Continue For
                strMovieTimes = arrTimeInfo(1)
                strMovieInfo = arrTimeInfo(2)

                ' All three calls use the same theater, date string and title, which together key
                ' the showing.
                oMediaLibrary.AddLocation(pstrTheater, Format(dDateNum, DATE_VIEW_FORMAT), strMovieTitle)
                oMediaLibrary.AddLocationValue(pstrTheater, Format(dDateNum, DATE_VIEW_FORMAT), strMovieTitle, MOVIE_TIMES, strMovieTimes)
                oMediaLibrary.AddLocationValue(pstrTheater, Format(dDateNum, DATE_VIEW_FORMAT), strMovieTitle, INFO, strMovieInfo)
                ' A title is added as media only once, however many theaters or days show it.
                If oMediaLibrary.MediaExists(strMovieTitle) = False Then
                    oMediaLibrary.AddMedia(strMovieTitle)
                End If
            Next
        Loop

    End Sub

    ''' <summary>
    ''' Turns a film's schedule table into one packed string per body row, replacing whatever array
    ''' the caller passes in. In each row the first cell is skipped, the second holds the date, the
    ''' third the features and the fourth the times.
    ''' </summary>
    Public Sub GetTimes(ByVal pstrTimesHTML As String, ByRef parrTimes() As String)
        Dim strCurrentTimes As String
        Dim lngRowCounter As Long
        Dim dDateNum As Date
        Dim strDateNum As String
        Dim strShowFeatures As String
        Dim strShowTimes As String

        ' Starting at -1 puts the first row at index 0. A table with no rows gives an empty array,
        ' not the caller's earlier one.
        lngRowCounter = -1
        ReDim parrTimes(lngRowCounter)
        strCurrentTimes = GetSubString(pstrTimesHTML, "<tbody>", "")

        Do
            strCurrentTimes = GetSubString(strCurrentTimes, "<tr", "")
            If strCurrentTimes = "N/A" Then Exit Do
            strCurrentTimes = GetSubString(strCurrentTimes, "<td>", "")

            strDateNum = GetSubString(strCurrentTimes, "<td>", "</td>")
            strCurrentTimes = GetSubString(strCurrentTimes, "<td>", "")
            ' "&nbsp;" is replaced so DateValue sees ordinary spaces.
            strDateNum = Replace(strDateNum, "&nbsp;", " ")
            strShowFeatures = StripAnyHTML(GetSubString(strCurrentTimes, "<td>", "</td>"))
            strShowFeatures = fstrTrim(strShowFeatures)
            strCurrentTimes = GetSubString(strCurrentTimes, "<td>", "")
            strShowTimes = StripAnyHTML(GetSubString(strCurrentTimes, "<td>", "</td>"))
            strShowTimes = fstrTrim(strShowTimes)

            ' DateValue parses with the current culture and throws on text it can't read; nothing
            ' here catches that, so the exception leaves GetTimes and its callers.
            dDateNum = DateValue(strDateNum)

            lngRowCounter = lngRowCounter + 1
            ReDim Preserve parrTimes(lngRowCounter)
            ' Times come before features here, the order GetMovieDetails reads as fields 1 and 2.
            parrTimes(lngRowCounter) = Format(dDateNum, DATE_FILE_FORMAT) & "|" & strShowTimes & "|" & strShowFeatures
        Loop
    End Sub

    ''' <summary>
    ''' Removes doubled tabs and doubled line feeds outright, then turns single ones into spaces.
    ''' Pairs are taken left to right, so three tabs between words leave one tab that becomes a
    ''' space, while four tabs vanish and join the words. Carriage returns are left alone.
    ''' </summary>
    Public Function fstrTrim(ByVal pstrString As String) As String
        Dim strString As String
        strString = Replace(pstrString, vbTab & vbTab, "")
        strString = Replace(strString, vbLf & vbLf, "")
        strString = Replace(strString, vbTab, " ")
        strString = Replace(strString, vbLf, " ")
        fstrTrim = strString
    End Function

    ''' <summary>
    ''' Gives a second name for a title. Two title patterns get fixed aliases; otherwise the first
    ''' parenthesised part is cut out, so "Title (3D)" gives "Title". With no parentheses, or no
    ''' closing one, the result is left unset, which the caller's &lt;&gt; "" test treats as empty.
    ''' </summary>
    Public Function fstrGetMovieAlias(ByVal pstrTitle As String) As String
        Dim intPos1 As Integer
        Dim intPos2 As Integer

        If InStr(pstrTitle, "0605") > 0 Then
            fstrGetMovieAlias = "06/05"
        ElseIf InStr(LCase(pstrTitle), "volle gas") > 0 Then
            fstrGetMovieAlias = "Vet Hard!"
        Else
            intPos1 = InStr(pstrTitle, "(")
            If intPos1 > 0 Then
                intPos2 = InStr(intPos1 + 1, pstrTitle, ")")
                If intPos2 > 0 Then
                    fstrGetMovieAlias = Trim(Left(pstrTitle, intPos1 - 1) _
                    & Mid(pstrTitle, intPos2 + 1))
                End If
            End If
        End If
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Nothing to release; the library and log given to the constructor are left open.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
#End Region
End Class

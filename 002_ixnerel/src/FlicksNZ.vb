' Collects one day's showtimes and movie details from downloaded web pages for selected theaters
' in a city, stores them in a MediaLibrary and logs progress. The constructor builds a
' FlicksNZTheaterList, whose parallel name and URL arrays drive GetMovieData. GetMovieData fetches
' each allowed theater page and reads the target day's table through GetMovieList, which turns to
' GetMovieTimes when a row only links to its times. It calls GetMoreMovieData once for each title
' not yet in the library. Pages are cached in the temp folder and reused when already present, and
' Dispose deletes the cached files.
Imports System.IO

Public Class FlicksNZ
    Inherits Flicks_NZ_Common_Declarations
    Implements IDisposable

	' *************************************************************
	Private Const DATE_VIEW_FORMAT As String = "dd.MM.yyyy"
	Private Const MOVIE_TIMES As String = "Times"
    Private Const CRITICS_GRADE As String = "CriticsGrade"
    Private Const DIRECTOR As String = "Director"
    Private Const STARRING As String = "Actors"
    Private Const GENRE As String = "Genre"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
	Private Const DURATION As String = "Runtime"
	Private Const RATING As String = "Rating"
    Private Const TEMP_FILE_EXT1 As String = "-act1.tmp"
    Private Const TEMP_FILE_EXT2 As String = "-act2.tmp"
    Private Const TRAILER_AVAILABLE As String = "Trailer"
	''' <summary>
	''' Indexed by a DayOfWeek value, whose Sunday = 0 ordering matches this array; DayOfWeekNZ and
	''' GetMovieTimes both rely on that.
	''' </summary>
	Private DaysOfWeek() = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
	Private oTheaterList As FlicksNZTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
	''' <summary>
	''' Theater names to process; any theater from the list that is not in here is skipped by
	''' GetMovieData.
	''' </summary>
	Private asValidTheaters() As String
    ''' <summary>
    ''' Media tag name, supplied by the caller, under which the trailer file reference is stored.
    ''' </summary>
    Private sTrailerMovieTag As String
    ''' <summary>
    ''' asMovieList, asMovieUrl and asMovieTime are parallel: GetMovieList fills all three together,
    ''' so index n refers to the same movie in each.
    ''' </summary>
    Private asMovieList() As String
    Private asMovieUrl() As String
    Private asMovieTime() As String
    ''' <summary>
    ''' sTitle and sTheater hold the current loop item in GetMovieData; GetMoreMovieData writes its
    ''' values under sTitle instead of taking the title as a parameter.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String
    ' *************************************************************

    '***************************************************************
	Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, _
                  ByVal CityLocation As String, ByVal ValidTheaters() As String, _
                  ByVal TargetDate As Date, ByVal TrailerMovieTag As String, _
                  ByVal TempFolderPath As String)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
		sCityLocation = CityLocation
		asValidTheaters = ValidTheaters
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath
        sTrailerMovieTag = TrailerMovieTag

        oLogFile.AddEntry("[FlicksNZ] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
		' Building the list downloads and parses the city's theaters at once, so construction
		' already does network or file work.
		oTheaterList = New FlicksNZTheaterList(sCityLocation, sTempFolderPath)

		' The inherited name and code arrays stay parallel: asTheaterCodeList(m) is the relative
		' page path for asTheaterList(m).
		asTheaterList = oTheaterList.GetTheaterList()
        asTheaterCodeList = oTheaterList.GetTheaterCodeList()
        oLogFile.AddEntry("[FlicksNZ] Downloaded.")
        oLogFile.AddEntry("")

    End Sub
	'---------------------------------------------------------------
	Public Sub GetMovieData()
		Dim sMovieUrl As String
		Dim m As Integer, n As Integer
		Dim sTheaterHtml As String
		Dim sMovieFilePath As String

        ' Tags are registered before any location or media values are added under them.
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(CRITICS_GRADE)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
		oMediaLibrary.AddMediaTag(DURATION)
		oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)

		For m = 0 To UpBound(asTheaterList, 1)
			sTheater = asTheaterList(m)

            ' ArraySearch returning -1 means the theater was not requested.
            If ArraySearch(asValidTheaters, sTheater) > -1 Then
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")
				' A page already saved in the temp folder is reused instead of being downloaded
				' again.
				If Not FileExists(sTempFolderPath & "FlicksNZ-TheaterList--" & Common.CleanUpFileName(sTheater) & TEMP_FILE_EXT) Then
                    SaveWebPageToFileUTF8(sTempFolderPath & "FlicksNZ-TheaterList--" & Common.CleanUpFileName(sTheater) & TEMP_FILE_EXT, "http://www.flicks.co.nz" & asTheaterCodeList(m), False)
				End If

                sTheaterHtml = ReadTextFileUTF8(sTempFolderPath & "FlicksNZ-TheaterList--" & Common.CleanUpFileName(sTheater) & TEMP_FILE_EXT)
                ' Removing CR and LF lets the start and end markers match across lines.
                sTheaterHtml = Replace(sTheaterHtml, Chr(13), "")
                sTheaterHtml = Replace(sTheaterHtml, Chr(10), "")
                ' Keeps only the showtimes table for the target day, whose id is "today" or a
                ' weekday name, up to its closing table tag.
                sTheaterHtml = GetSubString(sTheaterHtml, "id=""" & DayOfWeekNZ(dTargetDate.DayOfWeek) & """>", "</table")

				GetMovieList(sTheaterHtml)

				For n = 0 To UpBound(asMovieList, 1)
					sTitle = asMovieList(n)
                    ' Each movie gets a location entry for this theater and date, with its session
                    ' times stored as the Times value.
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT), sTitle)
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT), sTitle, MOVIE_TIMES, asMovieTime(n))
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

					' Details are fetched once per title: a movie shown at several theaters gets
					' location entries from each, but only the first one triggers AddMedia and
					' GetMoreMovieData.
					If Not oMediaLibrary.MediaExists(sTitle) Then
                        oMediaLibrary.AddMedia(sTitle)
						sMovieUrl = "http://www.flicks.co.nz" & asMovieUrl(n)
                        sMovieFilePath = sTempFolderPath & CleanUpFileName(sTitle) & TEMP_FILE_EXT

						If Not FileExists(sMovieFilePath) Then
                            SaveWebPageToFileUTF8(sMovieFilePath, sMovieUrl, False)
						End If

						GetMoreMovieData(sMovieFilePath)
					End If
				Next
			End If
		Next

        ' The theater list's cached files are deleted here, and Dispose calls this again, so
        ' GetMovieData has to finish before Dispose.
        oTheaterList.Dispose()
        oLogFile.AddEntry("[FlicksNZ] Completed.")
        oLogFile.AddEntry("")
	End Sub

    '---------------------------------------------------------------
    Private Sub GetMovieList(ByVal moviehtml As String)
        Dim oRow As Object
        Dim oTitle As Object
        Dim oUrl As Object
        Dim oTimes As Object

        ' Clearing the arrays first means each call holds only the rows of the given table, and
        ' the first ReDim grows from an empty array.
        asMovieList = Nothing
        asMovieUrl = Nothing
        asMovieTime = Nothing

        Do
            ' Each pass moves moviehtml past the next title cell, so the table is consumed row by
            ' row; oRow is that row's text up to its closing tag.
            moviehtml = GetSubString(moviehtml, "<td class=""title"">", "")
            oRow = GetSubString(moviehtml, "", "</tr")

            ' GetSubString yields "N/A" when a marker is missing, and that ends the loop.
            If Not oRow = "N/A" Then
                oTitle = GetSubString(oRow, "", "</a")
                oTitle = StripAnyHTML(oTitle).Trim()
                oTitle = CleanUpHtmlText(oTitle)

                oUrl = GetSubString(oRow, "<a href=""", """").Trim()

                oTimes = GetSubString(oRow, "<td class=""movie-session-times"">", "")
                ' Rows that only link to their times send the link to GetMovieTimes; IndexOf > 0
                ' needs the phrase to come after the start of the cell.
                If oTimes.ToString.IndexOf("Playing today, click for times") > 0 Then
                    Dim oMovieUrl = GetSubString(oTimes, "<a href=""", """").Trim()
                    oTimes = GetMovieTimes(oMovieUrl, oTitle)
                Else
                    oTimes = StripAnyHTML(oTimes).Trim()
                    oTimes = CleanUpHtmlText(oTimes)

                    ' Commas become single spaces and empty items are dropped, e.g. "10:00am, ,
                    ' 1:30pm" turns into "10:00am 1:30pm".
                    Dim vals = oTimes.ToString.Split(",")
                    oTimes = ""
                    For Each sVal In vals
                        If sVal.Trim <> "" Then
                            oTimes += sVal.Trim + " "
                        End If
                    Next
                    If oTimes.ToString.EndsWith(" ") Then
                        oTimes = oTimes.ToString.Substring(0, oTimes.ToString.Length - 1)
                    End If
                End If

                ' Grows each array by one in turn, keeping the three the same length.
                ReDim Preserve asMovieList(UpBound(asMovieList, 1) + 1)
                asMovieList(UpBound(asMovieList, 1)) = oTitle

                ReDim Preserve asMovieUrl(UpBound(asMovieUrl, 1) + 1)
                asMovieUrl(UpBound(asMovieUrl, 1)) = oUrl

                ReDim Preserve asMovieTime(UpBound(asMovieTime, 1) + 1)
                asMovieTime(UpBound(asMovieTime, 1)) = oTimes
            End If
        Loop Until oRow = "N/A"
    End Sub

    Private Function GetMovieTimes(ByVal url As String, ByVal movietitle As String) As String
        ' The cache name is built from the cleaned relative URL, so repeated links to the same
        ' page share one file.
        If Not FileExists(sTempFolderPath & "FlicksNZ-TheaterList--" & Common.CleanUpFileName(url) & TEMP_FILE_EXT) Then
            SaveWebPageToFileUTF8(sTempFolderPath & "FlicksNZ-TheaterList--" & Common.CleanUpFileName(url) & TEMP_FILE_EXT, "http://www.flicks.co.nz" & url, False)
        End If

        Dim oPage As Object = ReadTextFileUTF8(sTempFolderPath & "FlicksNZ-TheaterList--" & Common.CleanUpFileName(url) & TEMP_FILE_EXT)
        oPage = Replace(oPage, Chr(13), "")
        oPage = Replace(oPage, Chr(10), "")
        ' Chr(160), the non-breaking space, becomes a plain space so the day label and times match
        ' as normal text.
        oPage = Replace(oPage, Chr(160), " ")
        oPage = CleanUpHtmlText(oPage)

        ' Narrows the page to the block that starts at this movie's title link and ends at the
        ' closing sequence of the nested tables.
        oPage = GetSubString(oPage, """>" & movietitle & "<", "</table>                </td>              </tr>            </table>")

        ' Builds the session label as a three-letter weekday plus the unpadded day of month, e.g.
        ' a Sunday on the 5th gives "Sun 5".
        Dim sDayOfWeek = DaysOfWeek(dTargetDate.DayOfWeek).ToString.Substring(0, 3) & " " & dTargetDate.Day

        Dim oMovieTimes As Object = GetSubString(oPage, "class=""SessionDay"">" & sDayOfWeek, "</table>")
        ' When the day is not listed, "N/A" is returned and stored as the times.
        If oMovieTimes <> "N/A" Then
            ' Drops the rest of the tag that follows the day label.
            oMovieTimes = GetSubString(oMovieTimes, ">", "")
            oMovieTimes = StripAnyHTML(oMovieTimes)

            ' Each Replace shortens runs of spaces, so repeating until no double space remains
            ' leaves single spaces between times.
            While oMovieTimes.IndexOf("  ") <> -1
                oMovieTimes = oMovieTimes.Replace("  ", " ")
            End While
            oMovieTimes = oMovieTimes.ToString.Trim
            oMovieTimes = Replace(oMovieTimes, "*", "")
        End If

        Return oMovieTimes

    End Function
    '---------------------------------------------------------------
    Private Function DayOfWeekNZ(ByVal day As DayOfWeek) As String
        ' Only today's date maps to "today"; the same weekday a week later keeps its weekday name.
        If dTargetDate.Date = Now.Date Then
            Return "today"
        Else
            Return DaysOfWeek(day)
        End If
    End Function
    '---------------------------------------------------------------
    Private Sub GetMoreMovieData(ByVal filepath As String)
        Dim htmlText As Object = ReadTextFileUTF8(filepath)
        htmlText = Replace(htmlText, Chr(13), "")
        htmlText = Replace(htmlText, Chr(10), "")

        Dim oTemp As Object = htmlText
        ' The People's Reviews score is preferred; the Flicks Review score is used only when that
        ' section is absent.
        oTemp = GetSubString(oTemp, "The People's Reviews</a>", "</span")
        If oTemp <> "N/A" Then
            oTemp = StripAnyHTML(oTemp).Trim()
            oTemp = CleanUpHtmlText(Trim(oTemp))
            ' Val reads the leading number, so "3.5 stars" becomes "3.5/5", and text without a
            ' leading number gives "0/5".
            oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, Val(oTemp) & "/5")
        Else
            oTemp = htmlText
            oTemp = GetSubString(oTemp, "Flicks Review</a>", "</span")
            If oTemp <> "N/A" Then
                oTemp = StripAnyHTML(oTemp).Trim()
                oTemp = CleanUpHtmlText(Trim(oTemp))
                oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, Val(oTemp) & "/5")
            End If
        End If

        oTemp = htmlText
        oTemp = GetSubString(oTemp, "<div class=""left"">", "</div")
        If oTemp <> "N/A" Then
            oTemp = StripAnyHTML(oTemp)
            oTemp = CleanUpHtmlText(Trim(oTemp)).Trim()

            ' Cuts a trailing " [source: ...]" attribution; IndexOf > 0 leaves text that starts
            ' with it unchanged.
            If oTemp.ToString.IndexOf(" [source: ") > 0 Then
                oTemp = GetSubString(oTemp, "", " [source: ")
            End If
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, oTemp)
        End If

        oTemp = htmlText
        oTemp = GetSubString(oTemp, "<strong>Directed by</strong>", "</p")
        If oTemp <> "N/A" Then
            oTemp = StripAnyHTML(oTemp).Trim()
            oTemp = CleanUpHtmlText(Trim(oTemp)).Trim()
            ' Keeps only the names before any " (" or " [" suffix.
            If oTemp.ToString.IndexOf(" (") > 0 Then
                oTemp = GetSubString(oTemp, "", " (")
            End If
            If oTemp.ToString.IndexOf(" [") > 0 Then
                oTemp = GetSubString(oTemp, "", " [")
            End If
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, oTemp)
        End If

        oTemp = htmlText
        oTemp = GetSubString(oTemp, "<strong>Starring</strong>", "</p")
        If oTemp <> "N/A" Then
            oTemp = StripAnyHTML(oTemp).Trim()
            oTemp = CleanUpHtmlText(Trim(oTemp)).Trim()
            ' Cut at " ('" and then at " [" so that only the names remain.
            If oTemp.ToString.IndexOf(" ('") > 0 Then
                oTemp = GetSubString(oTemp, "", " ('")
            End If
            If oTemp.ToString.IndexOf(" [") > 0 Then
                oTemp = GetSubString(oTemp, "", " [")
            End If
            oMediaLibrary.AddMediaValue(sTitle, STARRING, oTemp)
        End If

        oTemp = htmlText
        oTemp = GetSubStringLastFirst(oTemp, "<p class=""details"">", "</p")
        If oTemp <> "N/A" Then
            oTemp = StripAnyHTML(oTemp).Trim()
            oTemp = CleanUpHtmlText(Trim(oTemp)).Trim()
            Dim str() As String = oTemp.ToString.Split("|")
            ' Requires exactly four "|"-separated parts: e.g. "Drama | 120 mins | M | x" stores
            ' Genre "Drama", Runtime "120 mins" and Rating "M", and the fourth part is not stored;
            ' with any other count none of them is stored.
            If str.GetUpperBound(0) = 3 Then
                oMediaLibrary.AddMediaValue(sTitle, GENRE, str(0).Trim)
                oMediaLibrary.AddMediaValue(sTitle, DURATION, str(1).Trim)
                ' A third part starting with "origin:" is not a rating and is skipped.
                If Not str(2).Trim.ToLower.StartsWith("origin:") Then
                    oMediaLibrary.AddMediaValue(sTitle, RATING, str(2).Trim)
                End If
            End If
        End If

        'Search for and get trailer value if available
        oTemp = htmlText
        ' The end marker is left out of the result, so ".flv" is appended again when the text
        ' after file:" is stored.
        oTemp = GetSubString(oTemp, "[""Trailer""]", ".flv")
        If oTemp <> "N/A" Then
            oMediaLibrary.AddMediaValue(sTitle, sTrailerMovieTag, GetSubString(oTemp, "file:""", "") & ".flv")
            ' TRAILER_AVAILABLE is set to "Yes" only when a trailer was found; otherwise no value
            ' is added.
            oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
        End If
    End Sub

	Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Removes the files matching "*-FlicksNZ.tmp". Theater-list files are removed by
        ' FlicksNZTheaterList.Dispose, called here too.
        DeleteFileSpec(sTempFolderPath & "*-FlicksNZ.tmp")
        oTheaterList.Dispose()
	End Sub
End Class

' Scrapes one day's cinema listings for a city from belbios.nl into a MediaLibrary. The
' constructor resolves the location to a city index and, when it is valid, builds a
' BelbiosNLTheaterList from the site's cinema select box. GetMovieData then visits each listed
' theater that also appears in the caller's valid list. For each, it fetches or reuses an agenda
' page for the target weekday and walks its HTML table row by row with fysnGetRow and fstrGetCol.
' Each row records the title with its show times and version note under the theater and date, and
' adds the title once as media with an alias from fstrGetMovieAlias. Pages are cached as temp
' files, and both Dispose methods delete files by name pattern, so GetMovieData has to run after
' construction and before disposal.
Option Explicit On

Imports System.Drawing
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Web.HttpServerUtility


''' <summary>
''' sPostalOrCityLocation, sTempFolderPath, lCityIndex and asTheaterList are assigned here but
''' declared outside this class; they carry state from the constructor into GetMovieData.
''' </summary>
Public Class BelbiosNL
    Inherits Belbios_NL_Common_Declarations
    Implements IDisposable

    ''' <summary>
    ''' Every location entry and value for a day is keyed with this same formatted string, so all
    ''' calls in one run line up.
    ''' </summary>
    Const DATE_VIEW_FORMAT As String = "MM/dd/yyyy"
#Region " Variable Declarations "
    ''' <summary>
    ''' Tag names registered with the media library; among them only MOVIE_TIMES, INFO and IMDBTITLE
    ''' receive values in this class.
    ''' </summary>
    Const MOVIE_TIMES As String = "Times"
    Const INFO As String = "Info"
    Const STARRING As String = "Actors"
    Const RATING As String = "Rating"
    Const DIRECTOR As String = "Director"
    Const DISTRIBUTOR As String = "Distributor"
    Const DURATION As String = "Runtime"
    Const GENRE As String = "Genre"
    Const IMDBTITLE As String = "alias"

    Dim oTheaterList As BelbiosNLTheaterList
    Dim oMediaLibrary As MediaLibrary
    Dim oLogFile As LogFile

    ''' <summary>
    ''' Theater names the caller wants; site theaters not found in this array are skipped.
    ''' </summary>
    Dim asValidTheaters() As String
    Dim dTargetDate As Date

    Dim sPosterImageTag As String
    Dim sPosterFolderPath As String
    Dim sDownloadPosters As Boolean

    ''' <summary>
    ''' False when the location was empty or not resolved, which makes GetMovieData only log
    ''' completion.
    ''' </summary>
    Dim bValidCity As Boolean

    Dim asMovieList() As String

    ''' <summary>
    ''' Current title and theater while GetMovieData walks the rows.
    ''' </summary>
    Dim sTitle As String
    Dim sTheater As String
#End Region

    ''' <summary>
    ''' The city lookup and theater list download both happen here, so GetMovieData depends on this
    ''' having run with a resolvable location.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, _
                   ByRef newLogFile As LogFile, _
                   ByVal PostalOrCityLocation As String, _
                   ByVal ValidTheaters() As String, _
                   ByVal TargetDate As Date, _
                   ByVal TempFolderPath As String, _
                   ByVal PosterImageTag As String, _
                   ByVal PosterFolderPath As String, _
                   ByVal DownloadPosters As Boolean)

        'Set any private variables
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        dTargetDate = TargetDate
        sPostalOrCityLocation = PostalOrCityLocation
        asValidTheaters = ValidTheaters
        sTempFolderPath = TempFolderPath
        sPosterImageTag = PosterImageTag
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters

        ' -1 stands for an unknown city; an empty location skips the lookup and stays -1.
        lCityIndex = -1

        If sPostalOrCityLocation <> "" Then
            lCityIndex = BelbiosNLGetCityIndex(sTempFolderPath, sPostalOrCityLocation)
        End If

        If lCityIndex <> -1 Then
            'Valid our city is, so get the theater list
            bValidCity = True
            oLogFile.AddEntry("[BelbiosNL] Downloading Theater List for """ & sPostalOrCityLocation & """ (" & lCityIndex & "), " & Format(dTargetDate, "dd-MM-yyyy") & "...")
            ' Constructing the list reads the cached cinema page, or downloads it, and fills the
            ' names immediately.
            oTheaterList = New BelbiosNLTheaterList(sPostalOrCityLocation, sTempFolderPath)

            ' The names GetMovieData iterates come only from here; with an invalid city this is
            ' never assigned.
            asTheaterList = oTheaterList.GetTheaterList()
            oLogFile.AddEntry("")
        Else
            'Invalid list (or error downloading list), so close the log entry
            'and do not attempt to extract any data
            bValidCity = False
            oLogFile.AddEntry("[BelbiosNL] Failed to download theater list for """ & sPostalOrCityLocation & """, " & Format(dTargetDate, "dd-MM-yyyy") & " (unknown city)...")
            oLogFile.AddEntry("")
        End If
    End Sub

    ''' <summary>
    ''' Fills the media library for the target date, but only for a known city and a date at most 6
    ''' days after today.
    ''' </summary>
    Public Sub GetMovieData()
        ' DateDiff counts whole days from today, so 7 or more days ahead yields no data; past
        ' dates are not excluded by this test.
        If DateDiff(DateInterval.Day, Today, dTargetDate) > 6 Then
            'Optimization only allow search from current date to next 6 days
            ' An unknown city or empty location has no theater list to dispose.
            If Not oTheaterList Is Nothing Then oTheaterList.Dispose()
            oLogFile.AddEntry("[BelbiosNL] Completed.")
            oLogFile.AddEntry("")
        ElseIf bValidCity = False Then
            oLogFile.AddEntry("[BelbiosNL] Completed.")
            oLogFile.AddEntry("")
        Else
            'Set the tags available for this data
            oMediaLibrary.AddLocationTag(MOVIE_TIMES)
            oMediaLibrary.AddLocationTag(INFO)
            oMediaLibrary.AddMediaTag(STARRING)
            oMediaLibrary.AddMediaTag(RATING)
            oMediaLibrary.AddMediaTag(sPosterImageTag)
            oMediaLibrary.AddMediaTag(DIRECTOR)
            oMediaLibrary.AddMediaTag(DISTRIBUTOR)
            oMediaLibrary.AddMediaTag(DURATION)
            oMediaLibrary.AddMediaTag(GENRE)
            oMediaLibrary.AddMediaTag(IMDBTITLE)

            'Now create Dates for Movies
            Dim sTempFilePath As String
            ' Site day parameter counted from Monday: Monday gives 0, Wednesday 2, Sunday 6.
            Dim iDowPrev As Integer = Weekday(dTargetDate, FirstDayOfWeek.Monday) - 1
            Dim i As Integer
            'Loop throught each thatre getting movie info
            For i = 0 To UpBound(asTheaterList, 1)
                sTheater = asTheaterList(i)
                ' ArraySearch returning -1 means the caller did not ask for this theater.
                If ArraySearch(asValidTheaters, sTheater) > -1 Then
                    'Have a valid Theater
                    oLogFile.AddEntry("[BelbiosNL] Creating Movie List for """ & sTheater & """ (" & Format(dTargetDate, "ddd dd-MM-yyyy") & " - " & iDowPrev & ")")
                    ' One cache file per city, theater and date, so a rerun for the same day
                    ' reuses the page instead of downloading again.
                    sTempFilePath = sTempFolderPath & CleanUpFileName(sPostalOrCityLocation) & "-" & CleanUpFileName(sTheater) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & TEMP_FILE_EXT

                    'Get the Theater Value
                    Dim sTheaterIndex As String = CStr(GetTheaterIndex(CInt(lCityIndex), sPostalOrCityLocation, sTheater))
                    oLogFile.AddEntry("[BelbiosNL] Theater index for """ & sTheater & """ is " & sTheaterIndex)
                    ' The string is compared with -1 through numeric conversion, so a theater
                    ' missing from the select box is skipped.
                    If sTheaterIndex <> -1 Then
                        Dim sSourceURL As String = "http://www.belbios.nl/agenda.php?city=" & CStr(lCityIndex) & "&nmovie=&cinema=" & sTheaterIndex & "&dagdeel=&day=" & CStr(iDowPrev) & "&&pageid=1"
                        'If the file does not exist, create it
                        If Not FileExists(sTempFilePath) Then
                            SaveWebPageToFile(sTempFilePath, sSourceURL, True)
                        End If

                        Dim sHTMLfile As String = ""
                        Dim sRow As String
                        Dim lStart As Long
                        Dim sAliasInfo As String
                        Dim sMovieAlias As String

                        'If the HTML file exists (See review section above),
                        'load it and perform basic cleanup
                        If FileExists(sTempFilePath) Then
                            sHTMLfile = ReadTextFile(sTempFilePath)
                            If sHTMLfile <> "" Then
                                ' Cuts to the body, then to just after the header row whose last
                                ' cell reads Tijden; if either marker is missing the text is
                                ' emptied and no rows are parsed.
                                lStart = InStr(sHTMLfile, "</head>")
                                If lStart = 0 Then
                                    sHTMLfile = ""
                                Else
                                    sHTMLfile = Mid(sHTMLfile, CInt(lStart + 6))
                                    lStart = InStr(sHTMLfile, "Tijden</td></tr>")
                                    If lStart = 0 Then
                                        sHTMLfile = ""
                                    Else
                                        sHTMLfile = Mid(sHTMLfile, CInt(lStart + 17))
                                    End If
                                End If
                            End If

                            'Get the Movie List for this day
                            Do While sHTMLfile <> ""
                                Dim asRow() As String = Nothing
                                ' A row needs at least three cells: index 1 holds the title and
                                ' index 2 the show times.
                                If fysnGetRow(sHTMLfile, asRow) = False OrElse UBound(asRow) < 2 Then
                                    Exit Do
                                End If
                                'Get the movie Name
                                sTitle = CleanUpHtmlText(asRow(1))
                                'Get Movie Alias
                                sAliasInfo = ""
                                sMovieAlias = fstrGetMovieAlias(sTitle, sAliasInfo)
                                sMovieAlias = CleanUpHtmlText(sMovieAlias)

                                ' The location is keyed by theater, day and title; the times and
                                ' info values below attach to it.
                                oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT), sTitle)

                                'Gather and store Movie times
                                asRow(2) = Replace(asRow(2), "<br>", ",")
                                asRow(2) = StripAnyHTML(asRow(2))
                                If Right(asRow(2), 1) = "," Then
                                    asRow(2) = Left(asRow(2), Len(asRow(2)) - 1)
                                End If
                                oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT), sTitle, MOVIE_TIMES, asRow(2))
                                oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT), sTitle, INFO, sAliasInfo)
                                oLogFile.AddEntry("[BelbiosNL]    """ & sTitle & """ - " & asRow(2) & IIf(sMovieAlias <> "", " (MovieAlias=""" & sMovieAlias & """)", ""))

                                'If the Media Does not exist, add the media
                                If Not oMediaLibrary.MediaExists(sTitle) Then
                                    oMediaLibrary.AddMedia(sTitle)
                                    If sMovieAlias <> "" Then
                                        oMediaLibrary.AddMediaValue(sTitle, IMDBTITLE, sMovieAlias)
                                    End If
                                End If

                                'Chop off the processed line
                                If Left(sHTMLfile, 5) = "</tr>" Then
                                    sHTMLfile = Mid(sHTMLfile, 7)
                                End If
                                'Continue processing until no more data in file
                            Loop
                        End If
                    End If
                End If
            Next i

            ' Removes the theater list's temp files once all theaters are processed.
            oTheaterList.Dispose()
            If UpBound(asTheaterList, 1) > 0 Then
                oLogFile.AddEntry("[BelbiosNL] Completed.")
            End If
            oLogFile.AddEntry("")
        End If
    End Sub

    ''' <summary>
    ''' Derives a title to look up and a version note from a listed title by testing rules in order;
    ''' the first match wins. Suffix rules set psInfo to the Dutch or original version note, while
    ''' named special cases and the " - " rule clear it. Example: "Shrek 2, NL" gives "Shrek 2" and
    ''' "Nederlandse versie".
    ''' </summary>
    Public Function fstrGetMovieAlias(ByVal pstrTitle As String, ByRef psInfo As String) As String
        ' The comma forms are tested before the bare "NL" and "OV" so the comma is removed as
        ' well; the bare tests are case sensitive and match any title ending in those letters.
        If Right(pstrTitle, 4) = ", NL" Then
            psInfo = "Nederlandse versie"
            fstrGetMovieAlias = Trim(Left(pstrTitle, Len(pstrTitle) - 4))
        ElseIf Right(pstrTitle, 4) = ", OV" Then
            psInfo = "Originele versie"
            fstrGetMovieAlias = Trim(Left(pstrTitle, Len(pstrTitle) - 4))
        ElseIf Right(pstrTitle, 2) = "NL" Then
            psInfo = "Nederlandse versie"
            fstrGetMovieAlias = Trim(Left(pstrTitle, Len(pstrTitle) - 2))
        ElseIf Right(pstrTitle, 4) = "(NL)" Then
            psInfo = "Nederlandse versie"
            fstrGetMovieAlias = Trim(Left(pstrTitle, Len(pstrTitle) - 4))
        ElseIf Right(pstrTitle, 2) = "OV" Then
            psInfo = "Originele versie"
            fstrGetMovieAlias = Trim(Left(pstrTitle, Len(pstrTitle) - 2))
        ElseIf Right(pstrTitle, 4) = "(OV)" Then
            psInfo = "Originele versie"
            fstrGetMovieAlias = Trim(Left(pstrTitle, Len(pstrTitle) - 4))
        ElseIf LCase(pstrTitle) = "ring ii" Then
            psInfo = ""
            fstrGetMovieAlias = "The Ring Two"
        ElseIf InStr(LCase(pstrTitle), "büyü") > 0 Then
            psInfo = ""
            fstrGetMovieAlias = "Büyü"
        ElseIf InStr(pstrTitle, "0605") > 0 Then
            psInfo = ""
            fstrGetMovieAlias = "06/05"
        ElseIf LCase(pstrTitle) = "the life aquatic" Then
            psInfo = ""
            fstrGetMovieAlias = "The Life Aquatic with Steve Zissou"
        ElseIf Right(LCase(pstrTitle), 4) = ", el" Then
            psInfo = ""
            fstrGetMovieAlias = Right(pstrTitle, 2) & " " & Left(pstrTitle, Len(pstrTitle) - 4)
        ElseIf InStr(LCase(pstrTitle), "omethings") <> 0 Then
            psInfo = ""
            fstrGetMovieAlias = Replace(pstrTitle, "omethings", "omething's")
        Else
            'Get up to " - "
            Dim lTitleSep As Long = InStr(pstrTitle, " - ")
            If lTitleSep > 0 Then
                psInfo = ""
                fstrGetMovieAlias = Left(pstrTitle, CInt(lTitleSep - 1))
            End If
        End If
    End Function

    ''' <summary>
    ''' Consumes one "&lt;tr&gt;" and each directly following "&lt;td" cell from pstrData, filling
    ''' pstrRow from index 0, and returns True when at least one cell was read. Data not starting
    ''' exactly with "&lt;tr&gt;" returns False and is left unchanged.
    ''' </summary>
    Public Function fysnGetRow(ByRef pstrData As String, ByRef pstrRow() As String) As Boolean
        fysnGetRow = False        'Assume failure
        Dim lCols As Long
        If Left(pstrData, 4) <> "<tr>" Then
            Exit Function
        End If
        pstrData = Mid(pstrData, 5)
        Dim sColData As String
        Do While Left(pstrData, 3) = "<td"
            sColData = fstrGetCol(pstrData)
            fysnGetRow = True

            ' The array grows one slot per cell, so UBound(pstrRow) is the cell count minus one.
            ReDim Preserve pstrRow(CInt(lCols))
            pstrRow(CInt(lCols)) = sColData
            lCols += 1
        Loop
    End Function

    ''' <summary>
    ''' Reads one cell's text and advances pstrData past its "&lt;/td&gt;". It returns Nothing when
    ''' the data does not start with "&lt;td" or a needed "&gt;" or "&lt;/td&gt;" is missing,
    ''' possibly after partly advancing pstrData.
    ''' </summary>
    Public Function fstrGetCol(ByRef pstrData As String) As String
        If Left(pstrData, 3) <> "<td" Then
            Exit Function
        End If
        'Reposition past the "<td>"
        Dim lStart As Long
        lStart = InStr(pstrData, ">")
        If lStart = 0 Then
            Exit Function
        End If
        pstrData = Mid(pstrData, CInt(lStart + 1))
        ' A link wrapping the cell content is skipped with its opening tag; its "</a>" is removed
        ' below.
        If Left(pstrData, 2) = "<a" Then
            lStart = InStr(pstrData, ">")
            If lStart = 0 Then
                Exit Function
            End If
            pstrData = Mid(pstrData, CInt(lStart + 1))
        End If
        lStart = InStr(pstrData, "</td>")
        If lStart = 0 Then
            Exit Function
        End If
        ' Example: "<td class=x><a href=y>Title</a></td>" yields "Title" and leaves pstrData just
        ' after the "</td>".
        fstrGetCol = Replace(Left(pstrData, CInt(lStart - 1)), "</a>", "")
        pstrData = Mid(pstrData, CInt(lStart + 5))
        'Strip out unwanted Hyperlinks
        Dim lLink As Long
        ' Any further "<a ...>" opening tags inside the cell are removed, keeping their link text.
        lLink = InStr(fstrGetCol, "<a")
        Do While lLink > 0
            lStart = InStr(CInt(lLink), fstrGetCol, ">")
            fstrGetCol = Left(fstrGetCol, CInt(lLink - 1)) & Mid(fstrGetCol, CInt(lStart + 1))
            lLink = InStr(fstrGetCol, "<a")
        Loop
        fstrGetCol = Trim(fstrGetCol)
        fstrGetCol = Replace(fstrGetCol, "&nbsp;", "")
        fstrGetCol = Replace(fstrGetCol, "<nobr>", "")
        fstrGetCol = Replace(fstrGetCol, "</nobr>", "")
        'Remove any stray breaks
        If Right(fstrGetCol, 6) = "<br />" Then
            fstrGetCol = Left(fstrGetCol, Len(fstrGetCol) - 6)
        End If
        lStart = InStr(fstrGetCol, "<br />")
        If lStart > 0 Then
            fstrGetCol = Replace(fstrGetCol, "<br />", ",")
        End If
    End Function

    ' This block of code parses and keeps only the array corresponding to values from store
    Private Function GetTheaterIndex(ByVal iCityIndex As Integer, ByVal sCity As String, ByVal sTheater As String)
        ' Returns the site's numeric id for a theater name from the city's cached cinema select
        ' page, downloading the page first if absent. Returns -1 when the city index is -1, the
        ' page is empty, the select box is missing, or no option name matches.
        Dim iTheaterIndex As Object = -1
        If Not iCityIndex = -1 Then
            If Not FileExists(sTempFolderPath & THEATER_TEMP_NAME & sCity & THEATER_TEMP_EXT) Then
                SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & sCity & THEATER_TEMP_EXT, "http://www.belbios.nl/select.php?city=" & CStr(iCityIndex) & "&itsme=0", True)
            End If
            Dim vSearch As String = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & sCity & THEATER_TEMP_EXT)
            If Not vSearch = "" Then
                'Read in File
                'Remove any before "<select name="stores""
                Dim vStart As Integer = InStr(vSearch, "<select name=" & Chr(34) & "cinema" & Chr(34))
                If Not vStart = 0 Then
                    vSearch = GetSubString(vSearch, "<select name=" & Chr(34) & "cinema" & Chr(34), "</select>")
                    'Remove before and including label for first row (yes ignoring first row)
                    vStart = InStr(vSearch, "<option")
                    If Not vStart = 0 Then
                        vSearch = Mid(vSearch, vStart)
                        vStart = InStr(2, vSearch, "<option")
                        If Not vStart = 0 Then
                            vSearch = Mid(vSearch, vStart)
                            ' Same parsing as CreateTheaterList, so the names in asTheaterList are
                            ' the names searched here.
                            vSearch = Replace(vSearch, vbTab, "")
                            'Stores
                            Do While True
                                Dim vValue As Object = ""
                                Dim vNumber As Object = 0
                                'Get next name
                                BelBiosNLGetOptionValue(vSearch, vValue, vNumber)
                                ' An empty name ends the scan.
                                If vValue = "" Then Exit Do
                                ' Matching ignores case, and the first match wins.
                                If LCase(sTheater) = LCase(vValue) Then
                                    iTheaterIndex = vNumber
                                    Exit Do
                                End If
                            Loop
                        End If
                    End If
                End If
            End If
        End If
        GetTheaterIndex = iTheaterIndex
    End Function

    'Extract Movie Times from the Online Page
    Private Function GetMovieTimes(ByVal moviehtml As String) As String
        ' Returns the text of the first table cell after the first "</b>", with tags stripped; an
        ' "N/A" result from GetSubString is treated as not found and gives an empty string.
        Dim searchElement As String
        moviehtml = GetSubString(moviehtml, "</b>", "")
        searchElement = "<td"
        'Movie Times table data element
        moviehtml = GetSubString(moviehtml, searchElement, "</td>")
        If Not moviehtml = "N/A" Then
            ' Prepends the search text so the cell's attributes and ">" form a whole tag for
            ' StripAnyHTML.
            moviehtml = searchElement & moviehtml
            moviehtml = StripAnyHTML(moviehtml)
            GetMovieTimes = moviehtml
        Else
            GetMovieTimes = ""
        End If

    End Function

    ''' <summary>
    ''' Deletes files in the temp folder ending in "-belbios.tmp".
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Remove Any Temp Files if Initially Present
        DeleteFileSpec(sTempFolderPath & "*-belbios.tmp")
    End Sub
End Class

''' <summary>
''' Builds the theater names for one city from the site's cinema select box during construction;
''' GetTheaterList returns that array and Dispose deletes the list's temp files.
''' </summary>
Public Class BelbiosNLTheaterList
    Inherits Belbios_NL_Common_Declarations
    Implements IDisposable

    Public Sub New(ByVal PostalOrCityLocation As String, _
                   ByVal TempFolderPath As String)

        'Set any private variables
        sPostalOrCityLocation = PostalOrCityLocation
        sTempFolderPath = TempFolderPath
        ' The list is filled here, so GetTheaterList can be called straight away; when the city
        ' index is -1 nothing is read and asTheaterList keeps whatever it held.
        CreateTheaterList()
    End Sub

    'Create Theater List
    Private Sub CreateTheaterList()
        ' Get City Index
        Dim vCityIndex As Object = BelbiosNLGetCityIndex(sTempFolderPath, sPostalOrCityLocation)
        'See if we got a valid city index
        If vCityIndex = -1 Then
        Else
            ' Get Theater Name
            If Not FileExists(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & THEATER_TEMP_EXT) Then
                ' Download is skipped when the cached page exists, so a file from an earlier run
                ' is reused.
                SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & THEATER_TEMP_EXT, "http://www.belbios.nl/select.php?city=" & CStr(vCityIndex) & "&itsme=0", True)
            End If
            Dim vSearch As String = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & THEATER_TEMP_EXT)
            If Not vSearch = "" Then
                'Read in File
                'Remove any before "<select name="Stores""
                Dim vStart As Integer = InStr(vSearch, "<select name=" & Chr(34) & "cinema" & Chr(34))
                If Not vStart = 0 Then
                    vSearch = GetSubString(vSearch, "<select name=" & Chr(34) & "cinema" & Chr(34), "</select>")
                    'Remove before and including label for first row (yes ignoring first row)
                    vStart = InStr(vSearch, "<option")
                    If Not vStart = 0 Then
                        vSearch = Mid(vSearch, vStart)
                        vStart = InStr(2, vSearch, "<option")
                        If Not vStart = 0 Then
                            vSearch = Mid(vSearch, vStart)
                            vSearch = Replace(vSearch, vbTab, "")
                            'Stores
                            Do While True
                                Dim vValue As Object = ""
                                Dim vNumber As Object = 0
                                'Get next name
                                BelBiosNLGetOptionValue(vSearch, vValue, vNumber)
                                If vValue = "" Then Exit Do
                                ' Appends each option name in page order.
                                ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                                asTheaterList(UpBound(asTheaterList, 1)) = CStr(vValue)
                            Loop
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the array itself, not a copy, so changes by the caller affect this list.
    ''' </summary>
    Public Function GetTheaterList() As String()
        GetTheaterList = asTheaterList
    End Function

    ''' <summary>
    ''' Deletes every file matching "BelbiosNL-TheaterList-*.tmp" in the temp folder, for any city,
    ''' not just this one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteFileSpec(sTempFolderPath & "BelbiosNL-TheaterList-*.tmp")
    End Sub
End Class

' Scrapes one day of cinema listings from kamo.hr into a MediaLibrary: showtimes per theater, and
' per movie an alias, IMDb id, plot, genre, runtime, release date, directors and actors. The
' constructor fixes the target day and downloads the theater names and URLs, so it must run before
' GetMovieData. GetMovieData then visits each allowed theater, caches its page in the temp folder,
' and lets GetMovieList fill the shared asMovieList/asMovieUrl pair. For each title it records
' times via GetMovieTimes, and, once per title, fetches the movie page for GetMoreMovieData, which
' reads the sTitle field set by the loop. Dispose deletes cached files matching "*-kc.tmp".
Imports System.Text.RegularExpressions
Public Class KamoCroatia
    Inherits Kamo_Croatia_Common_Declarations
    Implements IDisposable

#Region "Declaration"

    Private Const DATE_VIEW_FORMAT As String = "dd.MM.yyyy"
    Private Const MOVIE_TIMES As String = "Times"
    Private Const USER_REVIEW As String = "ImdbUserReview"
    Private Const STARRING As String = "Actors"
    Private Const DIRECTOR As String = "Director"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const GENRE As String = "Genre"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const DURATION As String = "Runtime"

    Private oTheaterList As KamoCroatiaTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    Private asValidTheaters() As String
    Private sIMDBTag As String
    Private sPosterFolderPath As String
    Private sPosterQuality As String
    Private sDownloadFile As Boolean
    Private sTrailerFolderPath As String
    ''' <summary>
    ''' Parallel to asMovieUrl: GetMovieList appends to both together, so index i of one matches
    ''' index i of the other.
    ''' </summary>
    Private asMovieList() As String
    Private asMovieUrl() As String
    ''' <summary>
    ''' Current title set by GetMovieData; GetMoreMovieData uses it as the library key for every
    ''' value it adds.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String
    Private iDayOffSet As Integer
#End Region

    Public Sub New(ByRef newMediaLibrary As MediaLibrary, _
                   ByRef newLogFile As LogFile, _
                   ByVal PostalOrCityLocation As String, _
                   ByVal ValidTheaters() As String, _
                   ByVal DayOffSet As Integer, _
                   ByVal IMDBTag As String, _
                   ByVal TempFolderPath As String)

        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        sPostalOrCityLocation = PostalOrCityLocation

        asValidTheaters = ValidTheaters
        iDayOffSet = DayOffSet

        ' An offset of 1 targets today and 3 targets the day after tomorrow; the raw offset also
        ' goes into the page URL and the cache file names.
        dTargetDate = Now.AddDays(iDayOffSet - 1)

        sIMDBTag = IMDBTag
        sTempFolderPath = TempFolderPath

        oLogFile.AddEntry("[KamoIT] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")

        oTheaterList = New KamoCroatiaTheaterList(sPostalOrCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList()
        asTheaterURLList = oTheaterList.GetTheaterURLList()
        oLogFile.AddEntry("[KamoIT] Downloaded.")
        oLogFile.AddEntry("")
    End Sub

    Public Sub GetMovieData()

        Dim iMovieLoopCounter As Integer
        Dim sTheaterURL As String
        Dim sMovieURL As String
        Dim sWebText As String
        Dim shtmlpage As String
        Dim itheater As Integer

        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(sIMDBTag)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(USER_REVIEW)
        oMediaLibrary.AddMediaTag(DURATION)

        For itheater = 0 To UpBound(asTheaterList, 1)

            sTheater = asTheaterList(itheater)

            ' A theater is processed only if its name is found in the allowed list passed to the
            ' constructor.
            If ArraySearch(asValidTheaters, sTheater) > -1 Then
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                sTheaterURL = "http://www.kamo.hr" & asTheaterURLList(itheater) & "&i_days=" & iDayOffSet

                ' The cache name holds the day offset and theater index, so a page already on disk
                ' is read again instead of downloaded.
                If FileExists(sTempFolderPath & THEATER_TEMP_NAME & iDayOffSet & "-" & itheater & TEMP_FILE_EXT) = False Then
                    SaveWebPageToFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & iDayOffSet & "-" & itheater & TEMP_FILE_EXT, sTheaterURL, "iso-8859-2", False)
                End If

                shtmlpage = ReadTextFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & iDayOffSet & "-" & itheater & TEMP_FILE_EXT, "iso-8859-2")
                ' Line breaks are removed so the markers searched by GetMovieList and
                ' GetMovieTimes match even where the page wraps them across lines.
                shtmlpage = Replace(shtmlpage, vbCr, "")
                shtmlpage = Replace(shtmlpage, vbLf, "")

                ' Its return value is ignored; the result is taken from the asMovieList and
                ' asMovieUrl fields.
                GetMovieList(shtmlpage)

                For iMovieLoopCounter = 0 To UpBound(asMovieList, 1)
                    sTitle = asMovieList(iMovieLoopCounter)

                    ' sWebText is reset to the theater page on every title because the movie page
                    ' below overwrites it.
                    sWebText = shtmlpage
                    ' The location key is the target date as dd.MM.yyyy, " - " and the weekday
                    ' name, so every title of one theater shares one date entry.
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sWebText, sTitle))
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    ' Details are fetched only the first time a title is seen, so a movie shown in
                    ' several theaters is downloaded and parsed once.
                    If oMediaLibrary.MediaExists(sTitle) = False Then

                        If FileExists(sTempFolderPath & THEATER_TEMP_NAME & iDayOffSet & "-" & CleanUpFileName(sTitle) & TEMP_FILE_EXT) = False Then
                            sMovieURL = "http://www.kamo.hr" & asMovieUrl(iMovieLoopCounter)
                            SaveWebPageToFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & iDayOffSet & "-" & CleanUpFileName(sTitle) & TEMP_FILE_EXT, sMovieURL, "iso-8859-2", False)
                        End If

                        sWebText = ReadTextFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & iDayOffSet & "-" & CleanUpFileName(sTitle) & TEMP_FILE_EXT, "iso-8859-2")
                        ' The media entry has to exist before GetMoreMovieData attaches its alias
                        ' and values to sTitle.
                        oMediaLibrary.AddMedia(sTitle)
                        GetMoreMovieData(sWebText)
                    End If

                    System.Threading.Thread.Sleep(10)
                Next iMovieLoopCounter

            End If

        Next itheater

        oTheaterList.Dispose()
        oLogFile.AddEntry("[KamoIT] Completed.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Walks the theater page marker by marker; GetSubString returns "N/A" when a marker is
    ''' missing, which ends the loop.
    ''' </summary>
    Private Function GetMovieList(ByVal moviehtml As String) As String()

        Dim smovielisthtml As String
        Dim smovietitle As String
        Dim smovieurl As String
        ' Cleared so titles from the previous theater don't carry over.
        asMovieList = Nothing
        asMovieUrl = Nothing
        Do

            ' Advances moviehtml past the next title anchor; the text up to the closing
            ' "</a></span></em>" is that anchor's body.
            moviehtml = GetSubString(moviehtml, "<span class=""btxt""><a", "")
            smovielisthtml = GetSubString(moviehtml, "", "</a></span></em>")

            If smovielisthtml <> "N/A" Then
                ' Puts back the "<a" consumed by the start marker so the href can be found and
                ' StripAnyHTML sees a whole tag.
                smovielisthtml = "<a " & smovielisthtml
                smovietitle = StripAnyHTML(smovielisthtml)
                'skip titles already in the list
                If asMovieList Is Nothing OrElse ArraySearch(asMovieList, smovietitle) = -1 Then
                    ReDim Preserve asMovieList(UpBound(asMovieList, 1) + 1)
                    asMovieList(UpBound(asMovieList, 1)) = Trim(smovietitle)

                    smovieurl = CleanUpHtmlText(GetSubString(smovielisthtml, "href=""", """"))
                    ReDim Preserve asMovieUrl(UpBound(asMovieUrl, 1) + 1)
                    asMovieUrl(UpBound(asMovieUrl, 1)) = Trim(smovieurl)
                End If
            End If
            System.Threading.Thread.Sleep(10)
        Loop Until moviehtml = "N/A"
    End Function

    ''' <summary>
    ''' Each time block starts at sFlag and runs to the next "&lt;td valign="top"&gt;", or to
    ''' "&lt;/tr" for the last block. A block counts when it contains the title as link text
    ''' (case-insensitive), and the text before its first "&lt;/span&gt;" is taken as the time. The
    ''' times are sorted as strings and joined by spaces, so blocks giving "20:00" and "18:00"
    ''' return "18:00 20:00".
    ''' </summary>
    Private Function GetMovieTimes(ByVal moviehtml As String, ByVal sTitle As String) As String

        ' Loop through each theater block to find the movie name
        Dim i As Integer
        Dim sWorkText As String
        sWorkText = ""

        Dim sTimeArray() As String = Nothing
        Dim sTime As String
        Dim sFlag As String

        sFlag = "<td valign=""top"">     <span class=""txt"">"

        While InStr(moviehtml, sFlag) > 0
            ' Cutting past the flag consumes it, which lets the While test find the next block or
            ' end.
            moviehtml = GetSubString(moviehtml, sFlag, "")
            sWorkText = GetSubString(moviehtml, "", "<td valign=""top"">")

            If sWorkText = "N/A" Then
                sWorkText = GetSubString(moviehtml, "", "</tr")
            End If

            If sWorkText.IndexOf(">" & sTitle & "</a></span></em>", StringComparison.InvariantCultureIgnoreCase) > 0 Then
                sTime = GetSubString(sWorkText, "", "</span>")

                sTime = CleanUpHtmlText(sTime)

                sTime = Trim(sTime)

                If sTime <> "" Then
                    ReDim Preserve sTimeArray(UpBound(sTimeArray, 1) + 1)
                    sTimeArray(UpBound(sTimeArray, 1)) = sTime
                End If
            End If
        End While
        sWorkText = ""

        If (sTimeArray Is Nothing) = False Then
            Array.Sort(sTimeArray)
            For i = 0 To sTimeArray.GetUpperBound(0)
                sWorkText = sWorkText & sTimeArray(i) & " "
            Next i
            sWorkText = Trim(sWorkText)
        End If

        If sWorkText <> "" Then
            Return (sWorkText)
        Else
            Return ("")
        End If

    End Function

    ''' <summary>
    ''' Drops CR/LF pairs, trims, and removes a single trailing dot, so " Drama." becomes "Drama".
    ''' </summary>
    Private Function Normalize(ByVal text As String) As String
        'remove all extra spaces
        Dim rv As String = Trim(text.Replace(vbCrLf, ""))

        'remove all last dots
        If rv.EndsWith(".") Then rv = rv.Substring(0, rv.Length - 1)

        Return rv.Trim()
    End Function

    ''' <summary>
    ''' Uppercases only the first character; for "drama, u boji, " it returns "Drama, u boji, ".
    ''' </summary>
    Private Function FirstLetterUpCase(ByVal s As String) As String

        If Not String.IsNullOrEmpty(s) AndAlso s.Length > 1 Then
            Return Char.ToUpper(s.Chars(0)) & s.Substring(1)
        Else
            Return s.ToUpper()
        End If

    End Function

    ''' <summary>
    ''' Every section restarts from the full htmltext, so a section whose markers are missing
    ''' ("N/A") is skipped without affecting the others.
    ''' </summary>
    Private Sub GetMoreMovieData(ByVal htmltext As String)

        Dim res As String
        res = htmltext

        ' The title of the movie (alias or original title)
        res = GetSubString(res, "<br/><span class=""txt"">(", ")")

        If res <> "N/A" Then
            res = StripAnyHTML(res)
            res = CleanUpHtmlText(res).Trim()
            oMediaLibrary.AddMediaAlias(sTitle, res.Trim().Replace("  ", " "))
        End If

        ' The movie IMDB Tag - we need to add 'tt' in front of the value
        res = htmltext
        ' The search is narrowed to the links area first, then the i_param value up to the closing
        ' quote is taken as the numeric IMDb id.
        res = GetSubString(res, "<span class=""btxt"">Linkovi:", "IMDb</a>")
        res = GetSubString(res, "i_param=", """")
        If res <> "N/A" Then
            res = StripAnyHTML(res).Trim()
            res = "tt" & res
            oMediaLibrary.AddMediaValue(sTitle, sIMDBTag, res.Trim().Replace("  ", " "))
        End If

        ' Plot Summary
        res = htmltext
        res = Replace(res, vbCr, "")
        res = Replace(res, vbLf, "")
        res = GetSubString(res, "<div class=""separator""></div><span class=""txt"">", "</span")
        If res <> "N/A" Then
            'remove quotes
            If (res.StartsWith("""") And res.EndsWith("""")) Then
                res = GetSubString(res, """", """")
            End If

            res = StripAnyHTML(res).Trim()
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, res.Trim().Replace("  ", " "))
        End If

        ' Genre/Year/Duration
        res = htmltext
        ' The block is comma-separated, such as "drama, u boji, 2010, 120 minuta": "drama" and "u
        ' boji" become genre, "2010" matches the four-digit pattern, and "120 minuta" gives
        ' duration "120".
        res = GetSubString(res, "<span class=""txt""> <span class=""btxt"">", "</span><br/>")
        If res <> "N/A" Then

            Dim genreText As String = String.Empty
            Dim durationText As String = String.Empty
            Dim year As String = String.Empty
            Dim otherText As String = String.Empty

            Dim patternyear As String = "^(\d{4})$"
            Dim parts() As String

            'split the string into separated parts: genre, year, duration
            parts = res.Split(","c)

            Dim part As String
            For Each part In parts
                part = StripAnyHTML(part)
                part = part.Trim()
                part = part.Replace("  ", " ")

                Dim Matchyear As Match = Regex.Match(part, patternyear)

                ' only add the genre if it is a known existing genre (ignore everything else here)
                If part.ToLower().Contains("u boji") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("crno-bijeli") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("serij") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("komedij") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("akcij") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("drama") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("animiran") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("program") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("vestern") Then
                    GoTo addGenre
                ElseIf part.ToLower().Contains("dokumentar") Then
                    GoTo addGenre
                Else
                    GoTo excludeGenre
                End If
addGenre:
                genreText = genreText & part & ", "

                ' Skips the excludeGenre block so a genre part is not also tested as duration or
                ' year.
                Continue For
excludeGenre:
                If part.ToLower().Contains("minuta") Then
                    durationText = FirstLetterUpCase(part.Replace("minuta", "").Trim())
                ElseIf Matchyear.Success Then
                    year = part
                Else
                    otherText = part
                End If
            Next

            genreText = FirstLetterUpCase(genreText)
            ' genreText always ends in ", " when a genre was found, so the last two characters are
            ' cut; "Drama, u boji, " becomes "Drama, u boji".
            If Not String.IsNullOrEmpty(genreText) And genreText.Length > 1 Then
                ' remove last ", "
                genreText = genreText.Substring(0, genreText.Length - 2)
                oMediaLibrary.AddMediaValue(sTitle, GENRE, genreText.Trim().Replace("  ", " "))
            End If
            durationText = FirstLetterUpCase(durationText)
            If Not String.IsNullOrEmpty(durationText) Then
                oMediaLibrary.AddMediaValue(sTitle, DURATION, durationText.Trim().Replace("  ", " "))
            End If

        End If

        ' Release Date
        res = htmltext
        ' Each of the twelve Months entries is replaced by its two-digit number and a dot (index 0
        ' gives "01."), and ". " collapses to "."; a day "5" followed by the name at index 2 and
        ' year yyyy becomes "5.03.yyyy".
        res = GetSubString(res, "Datum premijere: </span>", "</span")
        If res <> "N/A" Then
            res = StripAnyHTML(res).Trim()

            Dim month As Integer = 0

            Do
                res = Replace(res, Months(month), (month + 1).ToString("00") & ".").Replace(". ", ".").Trim()

                month = month + 1
            Loop Until month > 11

            ' format the date the way the application wants it
            If res.EndsWith(".") Then
                res = res.Substring(0, res.Length - 1)
            End If
            Dim result As String = res.Trim().Replace("  ", " ")
            'add leading zero (missing)
            Dim data() As String = result.Split("."c)
            ' Every part except the last (the year) is padded to two digits, so "5.03.yyyy"
            ' becomes "05.03.yyyy".
            For i = 0 To data.GetUpperBound(0) - 1
                data(i) = data(i).PadLeft(2, "0"c)
            Next
            res = String.Join(".", data)
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, res)
        End If

        ' Directors
        res = htmltext
        res = GetSubString(res, "redatelj:&nbsp;</span>", "<br/>")
        If res <> "N/A" Then
            res = StripAnyHTML(res).Trim()
            ' A leading comma left after stripping tags is dropped so the list doesn't start with
            ' an empty name.
            If res.StartsWith(",") Then
                res = res.Substring(1)
            End If
            ' Commas first become ", " and any doubled space after them is collapsed, so "A,B" and
            ' "A, B" both end as "A, B".
            res = Replace(Replace(res, ",", ", "), ",  ", ", ").Trim().Replace("  ", " ")
            res = Replace(Replace(res, vbCr, ""), vbLf, "")
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, res)
        End If

        ' Actors
        res = htmltext
        res = GetSubString(res, "<p><b>uloge: </b>", "</span>")
        If res <> "N/A" Then
            ' Line breaks between actor names become commas before the tags are stripped, so the
            ' names stay separated.
            res = Replace(res, "<br/>", ", ")
            res = StripAnyHTML(res).Trim()
            If res.StartsWith(",") Then
                res = res.Substring(1)
            End If
            res = Replace(Replace(res, ",", ", "), ",  ", ", ").Trim().Replace("  ", " ")
            res = Replace(Replace(res, vbCr, ""), vbLf, "")
            oMediaLibrary.AddMediaValue(sTitle, STARRING, res)
        End If
    End Sub

    ''' <summary>
    ''' Removes the cached pages named to match "*-kc.tmp", so the next run downloads those pages
    ''' again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Common.DeleteFileSpec(sTempFolderPath & "*-kc.tmp")
    End Sub
End Class

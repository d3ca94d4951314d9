' Builds a UK cinema schedule in a MediaLibrary from Yahoo UK pages. The constructor creates a
' YahooUKTheaterList, which downloads or reuses a combined per-date page of all cinemas and copies
' out its theater names. GetMovieData then rereads that page and cuts out the section for each
' theater named in ValidTheaters. For each film it records show times and, on a title's first
' appearance, reads details from the film's own cached page. The helper methods share the sTitle
' field with GetMovieData and are called from it.
Option Explicit On
Public Class YahooUK
    Inherits Yahoo_UK_Common_Declarations
    Implements IDisposable

    Private Const DATE_VIEW_FORMAT As String = "dd/MM/yyyy"
    Private Const MOVIE_TIMES As String = "Times"
    Private Const CRITICS_GRADE As String = "CriticsGrade"
    Private Const RATING As String = "Rating"
    Private Const STARRING As String = "Actors"
    Private Const DIRECTOR As String = "Director"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const GENRE As String = "Genre"
    Private Const DISTRIBUTOR As String = "Distributor"

    ''' <summary>
    ''' Kept so that GetMovieData can dispose it once parsing is done, which deletes the combined
    ''' theater page it cached.
    ''' </summary>
    Private oTheaterList As YahooUKTheaterList

    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    ''' <summary>
    ''' Only theaters whose names appear exactly in this list get movie data. All other scraped
    ''' theaters are skipped.
    ''' </summary>
    Private asValidTheaters() As String

    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    Private sDownloadPosters As Boolean

    Private asMovieList() As String
    ''' <summary>
    ''' Holds the film currently being processed. GetMoreMovieData reads it, so it must be set
    ''' before that call.
    ''' </summary>
    Private sTitle As String
    Private sTheater As String

#Region " Constructor and Destructor "
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal Country As String, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean)

        MyBase.New()
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sCountry = Country
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation)

        asValidTheaters = ValidTheaters

        dTargetDate = TargetDate
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters
        ' Building the theater list here means construction itself triggers the downloads, unless
        ' the cached file for this date already exists.
        oLogFile.AddEntry("[YahooUK] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        oTheaterList = New YahooUKTheaterList(sCountry, sPostalOrCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList()
        oLogFile.AddEntry("[YahooUK] Downloaded.")
        oLogFile.AddEntry("")

    End Sub
#End Region

#Region " Subroutines and Functions "
    ''' <summary>
    ''' Registers every tag first, so that the AddLocationValue and AddMediaValue calls below have
    ''' their tags in place.
    ''' </summary>
    Public Sub GetMovieData()

        Dim sMovieLink As String
        Dim sTempFile As String
        Dim sTempMovieData As String

        Dim sTempTheaterHTML As String
        Dim sTheaterHeading As String

        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(CRITICS_GRADE)
        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(RELEASE_DATE)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(DISTRIBUTOR)

        ' This is the file YahooUKTheaterList wrote, with the same name pattern. Line breaks are
        ' removed so that markers spanning lines still match.
        sTempMovieData = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        sTempMovieData = Replace(sTempMovieData, vbCr, "")
        sTempMovieData = Replace(sTempMovieData, vbLf, "")

        For iCount As Integer = 0 To UpBound(asTheaterList, 1)

            sTheater = asTheaterList(iCount)
            ' A theater is processed only when ArraySearch returns a non-negative index for it.
            If (ArraySearch(asValidTheaters, sTheater) > -1) Then

                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                sTempTheaterHTML = sTempMovieData
                sTheaterHeading = "at <strong>"
                ' The section starts after "at <strong>" plus the theater name. It ends at the
                ' next such heading or, for the last theater, at a "</table" marker.
                sTempTheaterHTML = GetSubString(sTempTheaterHTML, sTheaterHeading & sTheater, "")
                If (InStr(sTempTheaterHTML, sTheaterHeading) > 0) Then
                    sTempTheaterHTML = GetSubString(sTempTheaterHTML, "", sTheaterHeading)
                Else
                    sTempTheaterHTML = GetSubStringFirstLast(sTempTheaterHTML, "", "</table")
                End If

                ' Film names are taken in page order. The loop below relies on that order matching
                ' the row pairs it walks through.
                asMovieList = GetMovieList(sTempTheaterHTML)

                For iCount2 As Integer = 0 To UpBound(asMovieList, 1)

                    sTitle = asMovieList(iCount2)

                    ' Each location entry is keyed by theater, a day label such as "dd/MM/yyyy -
                    ' Friday" built from DaysOfWeek, and the title. The times come from the
                    ' section's current head.
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sTempTheaterHTML))

                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    ' Details are fetched only the first time a title is seen, so a film showing
                    ' at several theaters is downloaded and parsed once.
                    If Not (oMediaLibrary.MediaExists(sTitle)) Then

                        oMediaLibrary.AddMedia(sTitle)

                        sMovieLink = GetMovieLink(sTitle, sTempTheaterHTML)
                        If (sMovieLink <> "") Then

                            ' Per-film pages are cached under the cleaned title with the "-yu.tmp"
                            ' suffix, and an existing cache file is reused.
                            sTempFile = sTempFolderPath & CleanUpFileName(sTitle) & TEMP_FILE_EXT
                            If Not (FileExists(sTempFile)) Then
                                SaveWebPageToFile(sTempFile, sMovieLink, True)
                            End If
                            GetMoreMovieData(sTempFile)

                        End If

                    End If

                    ' Each film spans two table rows. Skipping two "</tr" markers moves the
                    ' section head to the next film, so GetMovieTimes and GetMovieLink read the
                    ' right rows.
                    sTempTheaterHTML = GetSubString(sTempTheaterHTML, "</tr", "")
                    sTempTheaterHTML = GetSubString(sTempTheaterHTML, "</tr", "")

                Next

            End If

        Next

        ' Deletes the combined theater page. YahooUK's own Dispose removes only the "-yu.tmp" film
        ' pages, which that page's name does not match.
        oTheaterList.Dispose()
        oLogFile.AddEntry("[YahooUK] Completed.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Loops over each "cintbl" block and keeps the text before "&lt;p&gt;", with tags stripped.
    ''' Any " (" suffix and a trailing UK certificate are cut off: for example "Some Film 12A"
    ''' becomes "Some Film". The loop ends when the name comes back "N/A", which is never added.
    ''' </summary>
    Private Function GetMovieList(ByVal moviehtml As String) As String()

        Dim sTempMovieName
        Dim sClassification As String
        Dim asReturn() As String

        Do

            moviehtml = GetSubString(moviehtml, "class=""cintbl"">", "")

            sTempMovieName = moviehtml
            sTempMovieName = GetSubString(sTempMovieName, "", "<p>")
            sTempMovieName = StripAnyHTML(sTempMovieName)
            sTempMovieName = Trim(sTempMovieName)

            If (InStr(sTempMovieName, " (") > 0) Then
                sTempMovieName = GetSubString(sTempMovieName, "", " (")
            End If

            ' The last space-separated word is compared against the certificate codes. A title
            ' that ends in one of these as a real word would lose it too.
            sClassification = GetSubStringLastFirst(sTempMovieName, " ", "")
            If (sClassification = "UC" Or _
                sClassification = "U" Or _
                sClassification = "PG" Or _
                sClassification = "12A" Or _
                sClassification = "12" Or _
                sClassification = "15" Or _
                sClassification = "18" Or _
                sClassification = "R18") Then
                sTempMovieName = GetSubStringFirstLast(sTempMovieName, "", " ")
            End If

            If (sTempMovieName <> "N/A") Then
                ReDim Preserve asReturn(UpBound(asReturn, 1) + 1)
                asReturn(UpBound(asReturn, 1)) = Trim(sTempMovieName)
            End If

        Loop Until (sTempMovieName = "N/A")

        Return asReturn

    End Function

    ''' <summary>
    ''' Skips two "&lt;table " openings and takes the contents of the second table. Cell ends become
    ''' ", " so the stripped text reads as a comma-separated list. The next call cuts at the
    ''' separator so none is left trailing.
    ''' </summary>
    Private Function GetMovieTimes(ByVal moviehtml As String) As String

        Dim sSeparator

        moviehtml = GetSubString(moviehtml, "<table ", "")
        moviehtml = GetSubString(moviehtml, "<table ", "")
        moviehtml = GetSubString(moviehtml, ">", "</table>")

        sSeparator = ", "

        moviehtml = Replace(moviehtml, "</td>", sSeparator)
        moviehtml = GetSubStringFirstLast(moviehtml, "", sSeparator)
        moviehtml = StripAnyHTML(moviehtml)
        moviehtml = Trim(moviehtml)

        ' An unmatched page gives an empty string instead of "N/A", so callers store blank times.
        If (moviehtml <> "N/A") Then
            Return moviehtml
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Takes the text before `"&gt;` plus the title, then the part after its last quote, which is
    ''' the href value. For `&lt;a href="/x"&gt;Title` this gives "/x", prefixed with the site root.
    ''' Returns "" when no match is found.
    ''' </summary>
    Private Function GetMovieLink(ByVal stitle As String, ByVal moviehtml As String) As String

        Dim sMovieLink

        sMovieLink = moviehtml
        sMovieLink = GetSubString(sMovieLink, "", """>" & stitle)
        sMovieLink = GetSubStringLastFirst(sMovieLink, """", "")

        If (sMovieLink = "N/A") Then
            Return ""
        Else
            Return "http://uk.movies.yahoo.com" & sMovieLink
        End If

    End Function

    ''' <summary>
    ''' Fills media values for sTitle from its cached page. Each field is cut from a fixed label to
    ''' an end marker and stored only when the result is not "N/A".
    ''' </summary>
    Private Sub GetMoreMovieData(ByVal filepath As String)

        Dim sTempMovieHTML, sTempMovieData

        sTempMovieData = ReadTextFile(filepath)
        sTempMovieData = Replace(sTempMovieData, vbCr, "")
        sTempMovieData = Replace(sTempMovieData, vbLf, "")

        If (sDownloadPosters) Then
            ' A poster already in the poster folder (.jpg checked before .gif) is reused as a
            ' local path. Otherwise the page's image address is recorded.
            If (FileExists(sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg")) Then
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg")
            ElseIf (FileExists(sPosterFolderPath & CleanUpFileName(sTitle) & ".gif")) Then
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & CleanUpFileName(sTitle) & ".gif")
            Else
                sTempMovieHTML = sTempMovieData
                sTempMovieHTML = GetSubString(sTempMovieHTML, "", ".jpg")
                If (sTempMovieHTML <> "N/A") Then
                    sTempMovieHTML = sTempMovieHTML & ".jpg"
                Else
                    sTempMovieHTML = sTempMovieData
                    sTempMovieHTML = GetSubString(sTempMovieHTML, "", ".gif")
                    If (sTempMovieHTML <> "N/A") Then
                        sTempMovieHTML = sTempMovieHTML & ".gif"
                    End If
                End If
                sTempMovieHTML = GetSubStringLastFirst(sTempMovieHTML, "http://", "")
                If (sTempMovieHTML <> "N/A") Then
                    sTempMovieHTML = "http://" & sTempMovieHTML
                    oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sTempMovieHTML)
                End If
            End If
        End If

        sTempMovieHTML = sTempMovieData
        ' The grade is the value after the last quote before `stars"`, stored with "/5" added, so
        ' a value of 4 becomes "4/5".
        sTempMovieHTML = GetSubString(sTempMovieHTML, "<em>The Critics", "stars""")
        sTempMovieHTML = GetSubStringLastFirst(sTempMovieHTML, """", "")
        If (sTempMovieHTML <> "N/A") Then
            oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, Trim(sTempMovieHTML) & "/5")
        End If

        sTempMovieHTML = sTempMovieData
        ' The rating is the text between the sixth occurrence of the title and the next "<br>". It
        ' depends on the page repeating the title that many times beforehand.
        sTempMovieHTML = GetSubString(sTempMovieHTML, sTitle, "")
        sTempMovieHTML = GetSubString(sTempMovieHTML, sTitle, "")
        sTempMovieHTML = GetSubString(sTempMovieHTML, sTitle, "")
        sTempMovieHTML = GetSubString(sTempMovieHTML, sTitle, "")
        sTempMovieHTML = GetSubString(sTempMovieHTML, sTitle, "")
        sTempMovieHTML = GetSubString(sTempMovieHTML, sTitle, "<br>")
        If (sTempMovieHTML <> "N/A") Then
            sTempMovieHTML = StripAnyHTML(sTempMovieHTML)
            oMediaLibrary.AddMediaValue(sTitle, RATING, Trim(sTempMovieHTML))
        End If

        sTempMovieHTML = sTempMovieData
        sTempMovieHTML = GetSubString(sTempMovieHTML, ">Cast</dt>", "</dd>")
        If (sTempMovieHTML <> "N/A") Then
            sTempMovieHTML = StripAnyHTML(sTempMovieHTML)
            ' Cast text also goes through CleanUpHtmlText, which the other fields skip.
            sTempMovieHTML = CleanUpHtmlText(sTempMovieHTML)
            oMediaLibrary.AddMediaValue(sTitle, STARRING, Trim(sTempMovieHTML))
        End If

        sTempMovieHTML = sTempMovieData
        sTempMovieHTML = GetSubString(sTempMovieHTML, ">Director</dt>", "</dd>")
        If (sTempMovieHTML <> "N/A") Then
            sTempMovieHTML = StripAnyHTML(sTempMovieHTML)
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Trim(sTempMovieHTML))
        End If

        sTempMovieHTML = sTempMovieData
        sTempMovieHTML = GetSubString(sTempMovieHTML, ">Release</dt>", "</dd>")
        If (sTempMovieHTML <> "N/A") Then
            sTempMovieHTML = StripAnyHTML(sTempMovieHTML)
            oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Trim(sTempMovieHTML))
        End If

        sTempMovieHTML = sTempMovieData
        sTempMovieHTML = GetSubString(sTempMovieHTML, ">Genre</dt>", "</dd>")
        If (sTempMovieHTML <> "N/A") Then
            sTempMovieHTML = StripAnyHTML(sTempMovieHTML)
            oMediaLibrary.AddMediaValue(sTitle, GENRE, Trim(sTempMovieHTML))
        End If

        sTempMovieHTML = sTempMovieData
        sTempMovieHTML = GetSubString(sTempMovieHTML, ">Distributor</dt>", "</dd>")
        If (sTempMovieHTML <> "N/A") Then
            sTempMovieHTML = StripAnyHTML(sTempMovieHTML)
            oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Trim(sTempMovieHTML))
        End If
    End Sub

    ''' <summary>
    ''' Removes only the per-film "-yu.tmp" pages. The theater list's files are deleted in
    ''' GetMovieData.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)

    End Sub

#End Region

End Class

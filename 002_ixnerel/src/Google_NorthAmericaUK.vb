' Builds a per-theater movie schedule in a MediaLibrary from Google movie listing pages for a US,
' Canadian or UK location on one date. Constructing GoogleNorthAmericaUK creates a
' GoogleNorthAmericaUKTheaterList, which downloads every results page, or reuses a cached temp
' file, and extracts the theater names. GetMovieData then rereads the cached HTML and keeps only
' theaters named in the valid list. It parses each kept theater's films into title, IMDB code,
' show times and certificate. The two classes share location, date, temp folder and theater list
' through their common base class, so GetMovieData must run after construction.
Imports ixnerel.Common

Public Class GoogleNorthAmericaUK
Inherits Google_NorthAmericaUK_Common_Declarations
Implements IDisposable

    Const DATE_VIEW_FORMAT As String = "MM/dd/yyyy"
    Const RATING As String = "Rating"
    Const MOVIE_TIMES As String = "Times"
    Private oTheaterList As GoogleNorthAmericaUKTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    ''' <summary>
    ''' Indexed by Date.DayOfWeek, so the order must stay Sunday first or date labels get the wrong
    ''' weekday.
    ''' </summary>
    Private DaysOfWeek() = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
    Private asValidTheaters() As String
    Private sIMDBTag As String

    Private asMovieList() As String

    Private sTitle As String

    Private sTheater As String

    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal Country As String, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal IMDBTag As String, ByVal TempFolderPath As String)
        Me.oMediaLibrary = newMediaLibrary
        Me.oLogFile = newLogFile

        Me.sCountry = Country
        Me.sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, False)
        Me.asValidTheaters = ValidTheaters
        Me.dTargetDate = TargetDate
        Me.sIMDBTag = IMDBTag
        Me.sTempFolderPath = TempFolderPath

        oLogFile.AddEntry("[GoogleNorthAmericaUK] Downloading Theater List for " & Format(Me.dTargetDate, DATE_VIEW_FORMAT) & " ...")
        ' The download or cache read happens here, so constructing this object fills asTheaterList
        ' before GetMovieData runs and may take network time.
        oTheaterList = New GoogleNorthAmericaUKTheaterList(Me.sCountry, Me.sPostalOrCityLocation, Me.dTargetDate, Me.sTempFolderPath)
        Me.asTheaterList = oTheaterList.GetTheaterList
        oLogFile.AddEntry("[GoogleNorthAmericaUK] Downloaded.")
        oLogFile.AddEntry("")

    End Sub

    Public Sub GetMovieData()

        Dim sHTML As String
        Dim sTheaterHTML As String

        Dim i As Int32
        Dim x As Int32
        Dim asMovieFields() As String

        sHTML = ReadTextFile(Me.sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(Me.sCountry & "-" & Me.sPostalOrCityLocation) & "-" & Format(Me.dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        ' Line breaks are removed so the multi-tag marker strings searched below still match where
        ' the HTML wraps between tags.
        sHTML = Replace(sHTML, vbCr, "")
        sHTML = Replace(sHTML, vbLf, "")

        sHTML = CleanUpHtmlText(sHTML)

        oMediaLibrary.AddLocationTag(MOVIE_TIMES)

        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(Me.sIMDBTag)

        For i = 0 To UpBound(Me.asTheaterList)
            Me.sTheater = Me.asTheaterList(i)

            ' Theaters missing from ValidTheaters are skipped, and their films never reach the
            ' library.
            If ArraySearch(Me.asValidTheaters, Me.sTheater) > -1 Then

                oLogFile.AddEntry("Creating Movie List for """ & Me.sTheater & """")

                sTheaterHTML = sHTML
                ' A theater's block runs from its bold name to the end of its table row. The
                ' cut-off closing tags are added back so the last film still has the
                ' "</font></td>" end marker that GetMovieList looks for.
                sTheaterHTML = GetSubString(sTheaterHTML, "<b dir=ltr>" & Me.sTheater, "</font></td></tr><tr>") & "</font></td></tr>"

                Call GetMovieList(sTheaterHTML)

                For x = 0 To UpBound(asMovieList)
                    ' Each entry is "title·code·times·certificate". A title containing Chr(183)
                    ' would shift the later fields.
                    asMovieFields = asMovieList(x).Split(Chr(183))

                    Me.sTitle = asMovieFields(0)

                    ' Location entries are keyed by theater, a label made of the target date in
                    ' MM/dd/yyyy plus " - " and the weekday name, and the title.
                    oMediaLibrary.AddLocation(Me.sTheater, Format(Me.dTargetDate, DATE_VIEW_FORMAT) & " - " & Me.DaysOfWeek(Me.dTargetDate.DayOfWeek), Me.sTitle)
                    oMediaLibrary.AddLocationValue(Me.sTheater, Format(Me.dTargetDate, DATE_VIEW_FORMAT) & " - " & Me.DaysOfWeek(Me.dTargetDate.DayOfWeek), Me.sTitle, MOVIE_TIMES, asMovieFields(2))

                    oLogFile.AddEntry(vbTab & """" & Me.sTitle & """")

                    ' Media values are set only the first time a title appears, so a film at
                    ' several theaters keeps the IMDB code and rating from the first theater
                    ' processed. Fields equal to "N/A" are not stored.
                    If oMediaLibrary.MediaExists((Me.sTitle)) = False Then

                        oMediaLibrary.AddMedia(Me.sTitle)

                        If asMovieFields(1) <> "N/A" Then oMediaLibrary.AddMediaValue(Me.sTitle, Me.sIMDBTag, asMovieFields(1))
                        If asMovieFields(3) <> "N/A" Then oMediaLibrary.AddMediaValue(Me.sTitle, RATING, asMovieFields(3))

                    End If

                Next

            End If

        Next

        Me.oTheaterList.Dispose()

        oLogFile.AddEntry("[GoogleNorthAmericaUK] Completed.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' Rebuilds asMovieList from one theater's HTML. Each pass moves past the next "&lt;b
    ''' dir=ltr&gt;" marker and reads one block, and the loop ends once GetSubString returns "N/A"
    ''' for a missing marker.
    ''' </summary>
    Private Sub GetMovieList(ByVal moviehtml As String)

        Me.asMovieList = Nothing

        Dim sTitle As String
        Dim sCertificateCode As String
        Dim sTimes As String
        Dim sIMDBCode As String

        Do
            moviehtml = GetSubString(moviehtml, "<b dir=ltr>", "")

            If moviehtml = "N/A" Then

            Else
                ' A block's details end at "</font></td>", and the title is the bold text at its
                ' start.
                Dim movieinfo = GetSubString(moviehtml, "", "</font></td>")
                sTitle = CleanUpHtmlText(GetSubString(movieinfo, "", "</b>"))


                sIMDBCode = GetSubString(movieinfo, "www.imdb.com/title/", "/")
                ' Drops everything up to the first "<br>", leaving the certificate line followed
                ' by the times.
                movieinfo = GetSubString(movieinfo, "<br>", "")

                ' The certificate follows "Rated " on the line before the second "<br>", up to
                ' the next " -"; "N/A" when there is none.
                sCertificateCode = Split(GetSubString(StripAnyHTML(GetSubString(movieinfo, "", "<br>")), "Rated ", ""), " -")(0).Trim()
                ' The times are the text after the second "<br>" in the film block.
                sTimes = GetSubString(movieinfo, "<br>", "")
                sTimes = CleanUpHtmlText(StripAnyHTML(sTimes).Trim())

                ' The array grows by one slot per film and keeps earlier entries. Fields are
                ' joined with Chr(183), which GetMovieData splits on.
                ReDim Preserve Me.asMovieList(UpBound(asMovieList) + 1)
                Me.asMovieList(UpBound(asMovieList)) = sTitle & Chr(183) & sIMDBCode & Chr(183) & sTimes & Chr(183) & sCertificateCode
            End If
        Loop Until moviehtml = "N/A"

    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' Removes files matching "*-gen.tmp" from the temp folder. The theater list's own Dispose is
    ''' called separately, at the end of GetMovieData.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        DeleteFileSpec(Me.sTempFolderPath & "*-gen.tmp")

    End Sub

#End Region

End Class

''' <summary>
''' Downloads and caches Google listing pages for one country, location and date, then extracts the
''' theater names; all of this runs from the constructor.
''' </summary>
Public Class GoogleNorthAmericaUKTheaterList
Inherits Google_NorthAmericaUK_Common_Declarations
Implements IDisposable

    Const DATE_URL_FORMAT As String = "yyyyMMdd"

    Public Sub New(ByVal Country As String, ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)

        Me.sCountry = Country

        Me.sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, True)

        Me.dTargetDate = TargetDate

        Me.sTempFolderPath = TempFolderPath

        Call CreateTheaterList()

    End Sub

    Private Sub CreateTheaterList()

        Dim nDaysBeyond
        Dim sHTML
        Dim sData
        Dim sAllData
        Dim sTheater


        Dim iStartParameter As Int32 = 0
        Dim sGoogleRooturl As String
        Dim sGoogleCountrySuffix As String
        ' Chooses the Google domain and the country word appended to the location in the query.
        Select Case Me.sCountry
            Case UNITED_STATES
                sGoogleRooturl = "http://www.google.com"
                sGoogleCountrySuffix = " USA"
            Case CANADA
                sGoogleRooturl = "http://www.google.ca"
                sGoogleCountrySuffix = " Canada"
            Case UNITED_KINGDOM
                sGoogleRooturl = "http://www.google.co.uk"
                sGoogleCountrySuffix = " UK"
        End Select
        ' Google's date parameter is a day offset from today, so a target date two days ahead
        ' gives date=2.
        nDaysBeyond = DateDiff(DateInterval.DayOfYear, Now.Date, Me.dTargetDate.Date)

        ' A cached page for this country, location and date is reused and no download is made.
        If Not FileExists(Me.sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(Me.sCountry & "-" & Me.sPostalOrCityLocation) & "-" & Format(Me.dTargetDate, DATE_URL_FORMAT) & THEATER_TEMP_EXT) Then

            ' Results come in pages of ten, fetched with start=0, 10, 20 and so on. After fetching
            ' start=10, the loop continues only if that page contains "&start=20" followed by a
            ' quote.
            Do
                Dim sGoogleTheatreCompleteUrl = sGoogleRooturl & "/movies?hl=en&sc=1&rl=1&near=" & Me.sPostalOrCityLocation & sGoogleCountrySuffix & "&date=" & nDaysBeyond & "&start=" & iStartParameter
                sData = SaveWebPageToString(sGoogleTheatreCompleteUrl, True)
                sAllData = sAllData + sData
                iStartParameter = iStartParameter + 10
            Loop Until sData.ToString.IndexOf("&start=" & iStartParameter & """") < 0

            ' All pages are written as one concatenated file, which both this class and
            ' GetMovieData parse.
            WriteTextFile(Me.sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(Me.sCountry & "-" & Me.sPostalOrCityLocation) & "-" & Format(Me.dTargetDate, DATE_URL_FORMAT) & THEATER_TEMP_EXT, True, sAllData)
            sAllData = ""
        End If
        sHTML = ReadTextFile(Me.sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(Me.sCountry & "-" & Me.sPostalOrCityLocation) & "-" & Format(Me.dTargetDate, DATE_URL_FORMAT) & THEATER_TEMP_EXT)

        Do
            ' Each theater block begins at this row marker, and its name is the text before the
            ' next "<br>", stripped of tags and trimmed.
            sHTML = GetSubString(sHTML, "<tr valign=top><td colspan=4>", "")
            If sHTML <> "N/A" Then

                sTheater = GetSubString(sHTML, "", "<br>")
                sTheater = StripAnyHTML(sTheater)
                sTheater = CleanUpHtmlText(sTheater).Trim

                ' A name that comes out as "N/A" is not added.
                If sTheater <> "N/A" Then

                    ReDim Preserve Me.asTheaterList(UpBound(Me.asTheaterList) + 1)

                    Me.asTheaterList(UpBound(Me.asTheaterList)) = sTheater

                End If

            End If

        Loop Until sHTML = "N/A"


    End Sub

    ''' <summary>
    ''' Callers receive the same array instance, so changes they make to it show up here too.
    ''' </summary>
    Public Function GetTheaterList() As String()

        Return Me.asTheaterList

    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' Called at the end of GetMovieData, and removes files in the temp folder matching this
    ''' pattern.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        DeleteFileSpec(Me.sTempFolderPath & "GoogleNorthAmericaUK-*.tmp")

    End Sub

#End Region

End Class

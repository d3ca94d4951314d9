Imports System.Drawing
Imports System.IO

#Region " MsnGermany "

''' <summary>
''' Reads the theater listing for one date, cuts it into one block per theater, and adds each film's
''' showtimes and details to the media library. Dispose deletes the per-movie page files.
''' </summary>
Public Class MsnGermany
    Inherits Msn_Germany_Common_Declarations
    Implements System.IDisposable

#Region " Declarations "
    '**********************************************************************
    '*  Private Constants
    '**********************************************************************
    Private Const DATE_VIEW_FORMAT As String = "dd.MM.yyyy"
    '-- Location Tags
    Private Const MOVIE_TIMES As String = "Times"
    '-- Media Tags
    Private Const CRITICS_GRADE As String = "CriticsGrade"
    Private Const DIRECTOR As String = "Director"
    Private Const STARRING As String = "Actors"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const TEMP_FILE_EXT1 As String = "-mgt1.tmp"
    Private Const TEMP_FILE_EXT2 As String = "-mgt2.tmp"
    Private Const TRAILER_AVAILABLE As String = "Trailer"

    '**********************************************************************
    '*  Private Variables
    '**********************************************************************
    Private DaysOfWeek() As Object = New Object() {"Sonntag", "Montag", "Dienstag", "Mittwoch", "Donnerstag", "Freitag", "Samstag"}

    '-- Associated Classes
    Private oTheaterList As MsnGermanyTheaterList
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    '-- Function Passed parameters
    Private asValidTheaters() As String
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    Private sDownloadPosters As Boolean
    Private sTrailerMovieTag As String
    Private sTrailerFolderPath As String
    Private sDownloadFile As Boolean

    '-- Arrays
    Private asMovieList() As String
    ''' <summary>
    ''' Kept parallel to asMovieList, so index J pairs a title with its relative page URL.
    ''' </summary>
    Private asMovieUrl() As String

    '-- Misc
    Private sTitle As String            'Title (duh!)
    ''' <summary>
    ''' GetMovieData sets this and sTitle before each call. GetMoreMovieData reads sTitle instead of
    ''' taking it as a parameter.
    ''' </summary>
    Private sTheater As String          'Theater

#End Region


#Region " MsnGermany New "
    '***********************************************************************
    '*  Procedure: MsnGermany
    '*        Date: 10/01/2005 09:55.15
    '*
    '* Description: Handles reading and processing the MsnGermany listings
    '*
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal CityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal PosterImageTag As String, ByVal TrailerMovieTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean, ByVal TrailerFolderPath As String, ByVal DownloadTrailers As Boolean)
        '-- Set Private Variables
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        '-- Set Passed Parameters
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
        '-- Download the Theater List
        oLogFile.AddEntry(SOURCE_LABEL & " Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
        ' GetMovieData indexes asTheaterList and asTheaterCodeList with the same I, so both must
        ' come from this one list object.
        oTheaterList = New MsnGermanyTheaterList(sCityLocation, dTargetDate, sTempFolderPath)
        asTheaterList = oTheaterList.GetTheaterList()
        asTheaterCodeList = oTheaterList.GetTheaterCodeList()
        oLogFile.AddEntry(SOURCE_LABEL & " Downloaded.")
        oLogFile.AddEntry("")
    End Sub

#End Region


#Region " GetMovieData "
    '***********************************************************************
    '*  Subroutine: GetMovieData
    '*        Date: 10/01/2005 11:38.55
    '*
    '* Description: Gets the movie data from the MsnGermany web site.
    '*
    Public Sub GetMovieData()
        '*************************************************
        '*  Local Variables
        '*************************************************
        Dim sTempFilePath As String             'Temp File Path
        Dim I As Integer                        'Loop Counter
        Dim J As Integer                        'Loop Counter
        Dim sUrl As String                      'URL
        Dim sMovieHtml As String                'Movie HTML
        Dim sSearchPattern As String            'Search Pattern

        '-- Read the Current Theater File
        Dim sMsnGermanyHtml As String = ReadTextFileUTF8(sTempFolderPath & THEATER_TEMP_NAME & sCityLocation & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        '-- Clean Up the File
        sMsnGermanyHtml = Replace(sMsnGermanyHtml, vbCr, "")
        ' With line breaks removed, the start and end markers passed to GetSubString can match
        ' text that spanned several lines.
        sMsnGermanyHtml = Replace(sMsnGermanyHtml, vbLf, "")

        '-- Add Location and Media Tags
        oMediaLibrary.AddLocationTag(MOVIE_TIMES)
        ' These tags are registered once, before the theater loop adds any values under them.
        oMediaLibrary.AddMediaTag(CRITICS_GRADE)
        oMediaLibrary.AddMediaTag(sPosterImageTag)
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)

        '-- Loop Through the Theater List
        For I = 0 To UpBound(asTheaterList)
            '-- Get the Current Theater
            sTheater = asTheaterList(I)

            '-- Check the Theater
            If ArraySearch(asValidTheaters, sTheater) > -1 Then
                '-- Log It
                oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

                '-- Strip Out only the Current Theater
                sMovieHtml = sMsnGermanyHtml
                ' "?address_id=" plus a theater code marks where that theater's block begins. An
                ' empty end marker keeps everything from there to the end of the page.
                sSearchPattern = "?address_id="
                sMovieHtml = GetSubString(sMovieHtml, sSearchPattern & asTheaterCodeList(I), "")

                '-- Only get the movies for one theater
                If I < UpBound(asTheaterCodeList) Then
                    '-- Loop until we find the next theater that exists
                    J = 1
                    ' This tries later codes in turn until one is found after this theater. Codes
                    ' that do not appear on the page are skipped.
                    Do While GetSubString(sMovieHtml, "", sSearchPattern & asTheaterCodeList(I + J)) = "N/A"
                        '-- Determine if this is the end of the listing
                        If I + J >= UpBound(asTheaterCodeList) Then
                            Exit Do
                        End If
                        J += 1
                    Loop

                    '-- Do we stop it here?
                    If GetSubString(sMovieHtml, "", sSearchPattern & asTheaterCodeList(I + J)) <> "N/A" Then
                        '-- Strip out the rest of the HTML
                        sMovieHtml = GetSubString(sMovieHtml, "", sSearchPattern & asTheaterCodeList(I + J))
                    End If
                End If

                '-- Get the Movie List
                GetMovieList(sMovieHtml)

                '-- Loop Through the Movie List
                For J = 0 To UpBound(asMovieList)
                    '-- Set the Title
                    sTitle = asMovieList(J)

                    '-- Add the Current Movie To The Library
                    oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
                    ' GetMovieTimes reads the first times cell left in sMovieHtml. This is correct
                    ' only because the end of this loop cuts sMovieHtml past the current film.
                    oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sMovieHtml))

                    '-- Log The Movie Title
                    oLogFile.AddEntry(vbTab & """" & sTitle & """")

                    '-- Get the Media Data
                    If oMediaLibrary.MediaExists(sTitle) = False Then
                        '-- Add the Media Item
                        oMediaLibrary.AddMedia(sTitle)

                        '-- Get the URL
                        sUrl = "http://film.unterhaltung.msn.de" & asMovieUrl(J)

                        '-- Define the Temp File Path
                        sTempFilePath = sTempFolderPath & CleanUpFileName(sTitle) & TEMP_FILE_EXT

                        '-- Save the Web Page into the File
                        If FileExists(sTempFilePath) = False Then
                            ' A page already in the temp folder is reused. Details are fetched
                            ' once per title, however many theaters show the film.
                            SaveWebPageToFileUTF8(sTempFilePath, sUrl, False)
                        End If

                        '-- Get the Full Movie Information
                        GetMoreMovieData(sTempFilePath)
                    End If

                    '-- Strip Out the Movie HTML
                    sSearchPattern = "</tr>"
                    ' This moves past the current film's row, so the next pass reads the next
                    ' film's times.
                    sMovieHtml = GetSubString(sMovieHtml, sSearchPattern, "")

                    '-- Loop Through any Alternate Movie Times and Strip them out
                    Do Until InStr(sMovieHtml, "movie_table_2"">") <> 0
                        '-- Strip Out the Movie HTML
                        sMovieHtml = GetSubString(sMovieHtml, sSearchPattern, "")

                        '-- Exit if we Scrape the next section (theater) in the HTML
                        If sMovieHtml = "N/A" Then
                            ' "N/A" means no "</tr>" is left. "N/A" holds no title marker, so
                            ' without this exit the loop would never end.
                            Exit Do
                        End If
                    Loop
                Next J
            End If
        Next I

        '-- Free the Theater List from memory
        oTheaterList.Dispose()

        '-- Log It
        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub

#End Region


#Region " GetMovieList "
    '***********************************************************************
    '*  Subroutine: GetMovieList
    '*        Date: 10/01/2005 11:58.03
    '*
    '* Description: Gets the movie list.  Effectively gets all of the movie
    '*              titles and urls from this theater list.
    '*
    Private Sub GetMovieList(ByVal moviehtml As String)
        '*************************************************
        '*  Local Variables
        '*************************************************
        Dim sTemp1 As Object                    'Temp 1
        Dim sTemp3 As Object                    'Temp 3
        Dim sUrlStartTag As String              'Url start tag
        Dim sUrlEndTag As String                'Url end tag

        '-- Initialize Movie Array
        Erase asMovieList
        Erase asMovieUrl

        '-----------------------------
        '-- Define URL Search Parameters
        '-----------------------------
        sUrlStartTag = "width:140px; "" class=""movie_table_2"">"
        sUrlEndTag = "</td"

        '-----------------------------
        '-- Populate Movie Array
        '-----------------------------
        Do
            '-- Get the Current Movie Title
            sTemp3 = GetSubString(moviehtml, sUrlStartTag, sUrlEndTag)

            '-- Exit if Not Found
            If sTemp3 <> "N/A" Then
                '-- Clean Up the Movie Title
                sTemp1 = sTemp3
                ' Tags are stripped only from the copy. sTemp3 keeps the raw cell so the link can
                ' still be read from it.
                sTemp1 = StripAnyHTML(sTemp1).Trim()
                sTemp1 = CleanUpHtmlText(sTemp1)

                '-- Add it to the Movie List
                ReDim Preserve asMovieList(UpBound(asMovieList) + 1)
                asMovieList(UpBound(asMovieList)) = sTemp1
                ReDim Preserve asMovieUrl(UpBound(asMovieUrl) + 1)
                ' This is the text from the first quote up to the quote before ">" in the raw
                ' cell. GetMovieData adds the host in front of it.
                asMovieUrl(UpBound(asMovieUrl)) = GetSubString(sTemp3, """", """>").Trim()

                '-- Remove it from the String
                moviehtml = Mid(moviehtml, InStr(moviehtml, sTemp3) + Len(sTemp3))
            End If
        Loop While sTemp3 <> "N/A"

    End Sub

#End Region


#Region " GetMovieTimes "
    '***********************************************************************
    '*  Function: GetMovieTimes
    '*  Date: 10/01/2005 12:11.26
    '*
    '*  Description: Gets the times for this theater
    '*
    Private Function GetMovieTimes(ByVal moviehtml As String) As String
        '-- Get the Times
        Dim sTemp1 As Object = GetSubString(moviehtml, "width:60px;", "<td")
        ' Two passes: first the text from "width:60px;" up to the next "<td", then the cell
        ' content between ">" and "</td".
        sTemp1 = GetSubString(sTemp1, ">", "</td")
        ' A miss in either pass gives an empty times value instead of the "N/A" marker.
        If sTemp1 = "N/A" Then
            sTemp1 = ""
        End If

        '-- Return the Data
        Return (sTemp1)
    End Function

#End Region


#Region " GetMoreMovieData "
    '***********************************************************************
    '*  Subroutine: GetMoreMovieData
    '*        Date: 10/01/2005 12:23.42
    '*
    '* Description: Loads more movie data
    '*
    Private Sub GetMoreMovieData(ByVal filepath As String)
        '*************************************************
        '*  Local Variables
        '*************************************************
        Dim sTemp1 As String                    'Temp 1
        Dim sTemp2 As Object                    'Temp 2
        Dim sTemp3 As Object                    'Temp 3
        Dim sTemp4 As Object                    'Temp 4
        Dim asTempArray() As String             'Temp Array
        Dim sTempVar As String                  'Temp var
        Dim sSearchPattern As String            'Search Pattern
        Dim sUrlSuffix As String                'Url suffix

        '-- Set the Search Pattern
        sSearchPattern = "MSNContentPlayerSmall.swf?phpURL="
        ' This text is appended as it stands to the end of the trailer URL.
        sUrlSuffix = "&sk=zwfrtz"

        '-- Read the Current Data File
        Dim sMsnGermanyHtml As String = ReadTextFileUTF8(filepath)
        '-- Clean Up the File
        sMsnGermanyHtml = Replace(sMsnGermanyHtml, vbCr, "")
        sMsnGermanyHtml = Replace(sMsnGermanyHtml, vbLf, "")

        ' Poster Image
        If sDownloadPosters Then
            ' A poster file already saved under the cleaned title is reused. Otherwise the remote
            ' URL is stored, and this method downloads nothing.
            If FileExists(sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg") Then
                oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & CleanUpFileName(sTitle) & ".jpg")
            Else
                sTemp1 = sMsnGermanyHtml
                sTemp3 = "src=""/edbimages"
                ' The src value is captured after "/edbimages", so that prefix is added back when
                ' the URL is built.
                sTemp1 = GetSubString(sTemp1, sTemp3, """ wid")
                If sTemp1 <> "N/A" Then
                    '-- URL
                    sTemp1 = "http://film.unterhaltung.msn.de/edbimages" & sTemp1
                    oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sTemp1)
                End If
            End If
        End If

        ' Critic Grade  --Not Available on msn source site

        ' Plot Outline
        sTemp1 = sMsnGermanyHtml
        ' The plot runs from the "Inhalt" heading to the next "<h2".
        sTemp1 = GetSubString(sTemp1, "Inhalt</h2>", "<h2")
        If sTemp1 <> "N/A" Then
            '-- Clean it up
            asTempArray = Split(sTemp1, "<p>")
            '-- sets up our string as blank to remove junk and pass into our media library
            sTemp1 = ""
            For Each sTempVar In asTempArray
                ' Each "<p>" part is stripped and trimmed, and empty parts are dropped. The rest
                ' are joined with single spaces, and the trailing space is trimmed when the value
                ' is stored.
                If StripAnyHTML(sTempVar).Trim() <> "" Then
                    sTemp1 = sTemp1 + StripAnyHTML(sTempVar).Trim() + " "
                End If
            Next sTempVar
            oMediaLibrary.AddMediaValue(sTitle, PLOT_OUTLINE, CleanUpHtmlText(Trim(sTemp1)))
        End If

        ' Director
        sTemp1 = sMsnGermanyHtml
        ' The director is the text from "Regisseur:" to the first "</li>" after it.
        sTemp1 = GetSubString(sTemp1, "Regisseur:", "</li>")
        If sTemp1 <> "N/A" Then
            sTemp1 = StripAnyHTML(sTemp1).Trim()
            oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, CleanUpHtmlText(Trim(sTemp1)))
        End If

        ' Starring
        sTemp1 = sMsnGermanyHtml
        sTemp1 = GetSubString(sTemp1, "Regisseur:", "<ul")
        ' The cast is the list items after the director's "</li>". A miss in either step leaves
        ' "N/A", which the next test catches.
        sTemp1 = GetSubString(sTemp1, "</li>", "</ul")
        If sTemp1 <> "N/A" Then
            '-- Clean it up
            sTemp1 = sTemp1.Replace("</li>", ",")
            sTemp1 = StripAnyHTML(sTemp1)
            asTempArray = sTemp1.Split(","c)
            '-- sets up our string as blank to remove junk and pass into our media library
            sTemp1 = ""
            For Each sTempVar In asTempArray
                If sTempVar.Trim() <> "" Then
                    sTemp1 = sTemp1 + sTempVar.Trim() + ","
                End If
            Next sTempVar
            '-- Remove the last comma
            If sTemp1.EndsWith(",") Then
                ' The EndsWith test also keeps Substring from being given a length of -1 when no
                ' names were kept.
                sTemp1 = sTemp1.Substring(0, sTemp1.Length - 1)
            End If
            oMediaLibrary.AddMediaValue(sTitle, STARRING, CleanUpHtmlText(Trim(sTemp1)))
        End If

        ' Trailer File
        sTemp1 = sMsnGermanyHtml
        ' The trailer is read from the player parameters between the search pattern and
        ' "&zoomURL=".
        sTemp1 = GetSubString(sTemp1, sSearchPattern, "&zoomURL=")
        If sTemp1 <> "N/A" Then
            sTemp3 = GetSubString(sTemp1, "", "&ISDNVideo")
            sTemp4 = GetSubString(sTemp1, "&DSLVideo=", "")
            '-- Url
            sTemp2 = CleanUpHTMLURL(sTemp3) & "/?file=" & CleanUpHTMLURL(sTemp4) & sUrlSuffix
            If sTemp3 <> "N/A" And sTemp4 <> "N/A" Then
                If sDownloadFile Then
                    ' A trailer already saved under the cleaned title is reused without
                    ' downloading it again.
                    If FileExists(sTrailerFolderPath & CleanUpFileName(sTitle) & ".flv") Then
                        oMediaLibrary.AddMediaValue(sTitle, sTrailerMovieTag, sTrailerFolderPath & CleanUpFileName(sTitle) & ".flv")
                        oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
                    Else
                        SaveWebBinaryToFile(sTrailerFolderPath & CleanUpFileName(sTitle) & ".flv", sTemp2)
                        ' Success is judged only by whether the file exists after the download
                        ' attempt.
                        If FileExists(sTrailerFolderPath & CleanUpFileName(sTitle) & ".flv") Then
                            oMediaLibrary.AddMediaValue(sTitle, sTrailerMovieTag, sTrailerFolderPath & CleanUpFileName(sTitle) & ".flv")
                            oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
                        Else
                            oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "No")
                        End If
                    End If
                Else
                    ' Without downloading, the remote URL is stored and marked available without
                    ' being checked.
                    oMediaLibrary.AddMediaValue(sTitle, sTrailerMovieTag, sTemp2)
                    oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "Yes")
                End If
            Else
                oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "No")
            End If
        Else
            ' Every title gets a TRAILER_AVAILABLE value, either "Yes" or "No".
            oMediaLibrary.AddMediaValue(sTitle, TRAILER_AVAILABLE, "No")
        End If
    End Sub

#End Region


#Region " IDisposable Members "
    '***********************************************************************
    '*  Function: Dispose
    '*        Date: 10/01/2005 02:15:10 PM
    '*
    '* Description: Implementation for the IDisposable interface.  Releases
    '*              the allocated resources.
    '*
    Public Sub Dispose() Implements System.IDisposable.Dispose
        '-- Delete Movie Temp Files
        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)
    End Sub

#End Region

End Class

#End Region

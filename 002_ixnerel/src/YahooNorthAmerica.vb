''' <summary>
''' Scrapes a cached theater-listings page and a per-movie detail page to fill a MediaLibrary with
''' showtimes and movie facts for one target date, writing progress to a LogFile. The constructor
''' stores the settings and downloads the theater list through YahooNorthAmericaTheaterList.
''' GetMovieData then splits the cached page into one section per allowed theater, lists the bold
''' titles, and walks the movie cells in order, sharing the current theater and title through fields
''' with the private helpers. Call GetMovieData after construction; Dispose later removes the temp
''' files matching the class's pattern.
''' </summary>
Public Class YahooNorthAmerica
  Inherits Yahoo_NorthAmerica_Common_Declarations
  Implements IDisposable
#Region "Private Constants and Enums"
  Private Const DATE_VIEW_FORMAT As String = "MM/dd/yyyy"
  Private Const RATING As String = "Rating"
  Private Const DURATION As String = "Runtime"
  Private Const MOVIE_TIMES As String = "Times"
  Private Const CRITICS_GRADE As String = "CriticsGrade"
  Private Const USER_GRADE As String = "YahooUserGrade"
  Private Const RELEASE_DATE As String = "ReleaseDate"
  Private Const DISTRIBUTOR As String = "Distributor"
  Private Const STARRING As String = "Actors"
  Private Const DIRECTOR As String = "Director"
#End Region
#Region "Private Dimensions"
  ''' <summary>
  ''' Indexed directly by DateTime.DayOfWeek, whose values start at Sunday = 0, so the order must
  ''' stay Sunday through Saturday.
  ''' </summary>
  Private DaysOfWeek() As Object = New Object() {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
  Private oTheaterList As YahooNorthAmericaTheaterList
  Private oMediaLibrary As MediaLibrary
  Private oLogFile As LogFile
  ''' <summary>
  ''' Theater names to process; a listed theater is skipped unless ArraySearch finds its exact name
  ''' here.
  ''' </summary>
  Private asValidTheaters() As String
  Private sPosterImageTag As String
  Private sPosterFolderPath As String
  Private sDownloadPosters As Boolean
  ''' <summary>
  ''' Rebuilt by GetMovieList for each theater; GetMovieData walks it by index.
  ''' </summary>
  Private asMovieList() As String
  ''' <summary>
  ''' Current movie and theater, set inside the GetMovieData loops and read by GetNextMovieData and
  ''' GetMoreMovieData, so those helpers only work during that loop.
  ''' </summary>
  Private sTitle As String
  Private sTheater As String
#End Region
#Region "Class Declarations"
  Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal Country As String, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As DateTime, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean)
    oMediaLibrary = newMediaLibrary
    oLogFile = newLogFile
    sCountry = Country
    ' The location is cleaned for URL use before the theater list is built from it.
    sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation)
    asValidTheaters = ValidTheaters
    dTargetDate = TargetDate
    sPosterImageTag = PosterImageTag
    sTempFolderPath = TempFolderPath
    sPosterFolderPath = PosterFolderPath
    sDownloadPosters = DownloadPosters
    oLogFile.AddEntry("[YahooNorthAmerica] Downloading Theater List for " & Format$(dTargetDate, DATE_VIEW_FORMAT) & " ...")
    ' asTheaterList's order must match the page's T anchors, because GetMovieData turns index
    ' nCount into anchor number nCount + 1.
    oTheaterList = New YahooNorthAmericaTheaterList(sCountry, sPostalOrCityLocation, dTargetDate, sTempFolderPath)
    asTheaterList = oTheaterList.GetTheaterList()
    oLogFile.AddEntry("[YahooNorthAmerica] Downloaded.")
    oLogFile.AddEntry("")
  End Sub
#End Region
#Region "Class Methods"
  Public Sub GetMovieData()
    Dim sContent, sTheaterHTML, sMovieURL, sFilePath As String
    Dim nCount, nMovie As Integer
    ' Reads the theater page cached in the temp folder under the date-stamped theater name.
    sContent = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format$(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
    ' CR and LF are stripped so markup markers that span lines still match as one string.
    sContent = Replace(sContent, Chr(13), "", , , CompareMethod.Binary)
    sContent = Replace(sContent, Chr(10), "", , , CompareMethod.Binary)
    'Remove any legend at the bottom of the file
    If InStr(sContent, "<b>Legend:</b>", CompareMethod.Binary) > 0 Then
      sContent = Common.GetSubString(sContent, "", "<b>Legend:</b>")
    End If
    'Create Properties and Tags
    oMediaLibrary.AddLocationTag(MOVIE_TIMES)
    oMediaLibrary.AddMediaTag(RATING)
    oMediaLibrary.AddMediaTag(DURATION)
    oMediaLibrary.AddMediaTag(sPosterImageTag)
    oMediaLibrary.AddMediaTag(CRITICS_GRADE)
    oMediaLibrary.AddMediaTag(USER_GRADE)
    oMediaLibrary.AddMediaTag(RELEASE_DATE)
    oMediaLibrary.AddMediaTag(DISTRIBUTOR)
    oMediaLibrary.AddMediaTag(STARRING)
    oMediaLibrary.AddMediaTag(DIRECTOR)
    'Obtain Movie Data for each theater that is valid
    For nCount = 0 To Common.UpBound(asTheaterList, 1)
      sTheater = asTheaterList(nCount)
      ' A theater is processed only if its exact name appears in the allowed list; ArraySearch
      ' returning -1 means skip.
      If Common.ArraySearch(asValidTheaters, sTheater) > -1 Then
        oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")
        sTheaterHTML = sContent
        'Get the current theater's information
        If InStr(sTheaterHTML, "name=""T" & nCount + 2 & """><b>", CompareMethod.Binary) > 0 Then
          sTheaterHTML = Common.GetSubString(sTheaterHTML, "name=""T" & nCount + 1 & """><b>", "name=""T" & nCount + 2 & """><b>")
        Else
          sTheaterHTML = Common.GetSubString(sTheaterHTML, "name=""T" & nCount + 1 & """><b>", "")
        End If
        ' Skips the theater header so the text starts at the first movie cell.
        sTheaterHTML = Common.GetSubString(sTheaterHTML, "<td width=""50%""", "")
        'Create the movie list for the current theater
        GetMovieList(sTheaterHTML)
        For nMovie = 0 To Common.UpBound(asMovieList, 1)
          sTitle = asMovieList(nMovie)
          'AddLocation
          oMediaLibrary.AddLocation(sTheater, Format$(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
          'AddLocationValue for movie times
          oMediaLibrary.AddLocationValue(sTheater, Format$(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sTheaterHTML))
          oLogFile.AddEntry(vbTab & """" & sTitle & """")
          ' Movie-level facts are fetched only the first time a title is seen, so a film shown at
          ' several theaters is looked up once.
          If oMediaLibrary.MediaExists(sTitle) = False Then
            oMediaLibrary.AddMedia(sTitle)
            'Get all "more" movie data
            sMovieURL = GetNextMovieData(sTheaterHTML)
            If sMovieURL <> "N/A" Then
              sFilePath = sTempFolderPath & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT
              ' The detail page is cached under the cleaned title and reused if already present.
              If Common.FileExists(sFilePath) = False Then Common.SaveWebPageToFile(sFilePath, sMovieURL, True)
              'Obtain movie data from the temp file
              GetMoreMovieData(sFilePath)
            End If
          End If
          ' Moves the text past the next "<td" so the following movie's cell comes first;
          ' GetMovieTimes and GetNextMovieData both read from the start of sTheaterHTML.
          sTheaterHTML = Common.GetSubString(sTheaterHTML, "<td", "")
        Next nMovie
      End If
    Next nCount
    ' The theater list object is disposed here, at the end of this method.
    oTheaterList.Dispose()
    oLogFile.AddEntry("[YahooNorthAmerica] Completed.")
    oLogFile.AddEntry("")
  End Sub
  ''' <summary>
  ''' Collects every remaining &lt;b&gt;…&lt;/b&gt; text as a title. The showtime and ticket labels
  ''' are removed first so they are not taken as titles. The loop ends when GetSubString returns
  ''' "N/A".
  ''' </summary>
  Private Sub GetMovieList(ByVal moviehtml As String)
    'Only one theater is provided via argument at a time.
    Dim varMovie As String
    asMovieList = Nothing
    moviehtml = Replace(moviehtml, "<b>Showtimes:</b>", "", , , CompareMethod.Binary)
    moviehtml = Replace(moviehtml, "<b>Buy Tickets:</b>", "", , , CompareMethod.Binary)
    Do
      varMovie = Common.GetSubString(moviehtml, "<b>", "</b>")
      If varMovie <> "N/A" Then
        ' Cuts the text just after this occurrence, so the next pass finds the next bold title.
        moviehtml = Mid$(moviehtml, InStr(moviehtml, "<b>" & varMovie & "</b>", CompareMethod.Binary) + Len("<b>" & varMovie & "</b>"))
        ' " & " becomes " and ", e.g. "Salt & Pepper" is stored as "Salt and Pepper"; the title
        ' then keys both location and media entries.
        varMovie = Replace(varMovie, " & ", " and ", , , CompareMethod.Binary)
        ' Starting from Nothing, each pass grows the array by one and writes the new last slot.
        ReDim Preserve asMovieList(Common.UpBound(asMovieList, 1) + 1)
        asMovieList(Common.UpBound(asMovieList, 1)) = varMovie
      End If
    Loop While varMovie <> "N/A"
  End Sub
  Private Function GetMovieTimes(ByVal moviehtml As String) As String
    'Only movie html is provided via an argument at a time.
    Dim varMovieTimes, varData As String
    ' Limits the text to the current cell, ending at whichever comes first: the next "<td" or the
    ' row's "</tr>".
    If InStr(moviehtml, "<td", CompareMethod.Text) > 0 And Len(Common.GetSubString(moviehtml, "", "<td")) < Len(Common.GetSubString(moviehtml, "", "</tr>")) Then
      moviehtml = Common.GetSubString(moviehtml, "", "<td")
    Else
      moviehtml = Common.GetSubString(moviehtml, "", "</tr>")
    End If
    varMovieTimes = moviehtml
    varMovieTimes = Replace(varMovieTimes, "&nbsp;", " ", , , CompareMethod.Binary)
    ' Labels are tried in priority order: "Buy Tickets:", then "Showtimes:", then "Starts on ".
    ' The first match wins, and an empty string means none was found.
    varData = "Buy Tickets:"
    If InStr(varMovieTimes, varData, CompareMethod.Binary) > 0 Then
      varMovieTimes = Common.GetSubString(varMovieTimes, varData, "")
      varMovieTimes = Common.StripAnyHTML(varMovieTimes)
      GetMovieTimes = Trim$(varMovieTimes)
      Exit Function
    End If
    varData = "Showtimes:"
    If InStr(varMovieTimes, varData, CompareMethod.Binary) > 0 Then
      varMovieTimes = Common.GetSubString(varMovieTimes, varData, "")
      varMovieTimes = Common.StripAnyHTML(varMovieTimes)
      GetMovieTimes = Trim$(varMovieTimes)
      Exit Function
    End If
    varData = "Starts on "
    If InStr(varMovieTimes, varData, CompareMethod.Binary) > 0 Then
      ' The label is put back because GetSubString drops its start marker, e.g. "Starts on " plus
      ' the text up to the next <br>.
      varMovieTimes = varData & Common.GetSubString(varMovieTimes, varData, "<br>")
      GetMovieTimes = Trim$(varMovieTimes)
      Exit Function
    End If
    GetMovieTimes = ""
  End Function
  ''' <summary>
  ''' Returns the movie's detail link and, as a side effect, records rating and runtime for sTitle
  ''' from the text between the cell's first two &lt;br&gt; tags.
  ''' </summary>
  Private Function GetNextMovieData(ByVal theaterhtml As String) As String
    Dim varLink, varData As String
    If InStr(theaterhtml, "<td", CompareMethod.Text) > 0 And Len(Common.GetSubString(theaterhtml, "", "<td")) < Len(Common.GetSubString(theaterhtml, "", "</tr>")) Then
      theaterhtml = Common.GetSubString(theaterhtml, "", "<td")
    Else
      theaterhtml = Common.GetSubString(theaterhtml, "", "</tr>")
    End If
    varLink = theaterhtml
    varLink = Common.GetSubString(varLink, "", "<b>")
    ' The link prefix depends on the country. The text before the first <b> is cut from the prefix
    ' up to the closing quote and bracket.
    If sCountry = UNITED_STATES Then
      varLink = "http://movies.yahoo.com/movie/" & Common.GetSubString(varLink, "http://movies.yahoo.com/movie/", "")
    Else
      varLink = "http://ca.movies.yahoo.com/movie/" & Common.GetSubString(varLink, "http://ca.movies.yahoo.com/movie/", "")
    End If
    varLink = Common.GetSubString(varLink, "", """>")
    GetNextMovieData = varLink
    varData = theaterhtml
    varData = Common.GetSubString(varData, "<br>", "<br>")
    varData = Common.StripAnyHTML(varData)
    varData = Replace(varData, "&nbsp;", " ", , , CompareMethod.Binary)
    varData = Trim$(varData)
    ' "Not Rated" must be tested before "Rated", since it contains that word. For "Not Rated, 95
    ' min" the rating stays "Not Rated" and the runtime is "95 min".
    If InStr(varData, "Not Rated", CompareMethod.Binary) > 0 Then
      If InStr(varData, "min", CompareMethod.Binary) > 0 Then
        oMediaLibrary.AddMediaValue(sTitle, RATING, Common.GetSubString(varData, "", ","))
        oMediaLibrary.AddMediaValue(sTitle, DURATION, Common.GetSubString(varData, ", ", ""))
      Else
        oMediaLibrary.AddMediaValue(sTitle, RATING, varData)
      End If
    ElseIf InStr(varData, "Rated", CompareMethod.Binary) > 0 Then
      ' For "Rated PG-13, 1 hr. 50 min." the runtime is "1 hr. 50 min." and the rating is "PG-13".
      ' The rating is taken from the part before the comma, with "Rated " removed.
      If InStr(varData, "min", CompareMethod.Binary) > 0 Then
        oMediaLibrary.AddMediaValue(sTitle, DURATION, Common.GetSubString(varData, ", ", ""))
        varData = Common.GetSubString(varData, "", ",")
        varData = Replace(varData, "Rated ", "", , , CompareMethod.Binary)
        oMediaLibrary.AddMediaValue(sTitle, RATING, varData)
      Else
        varData = Replace(varData, "Rated ", "", , , CompareMethod.Binary)
        oMediaLibrary.AddMediaValue(sTitle, RATING, varData)
      End If
    ElseIf InStr(varData, "min", CompareMethod.Binary) > 0 Then
      oMediaLibrary.AddMediaValue(sTitle, DURATION, varData)
    End If
  End Function
  ''' <summary>
  ''' Parses the cached detail page for sTitle. Each field starts again from the full buffer, so one
  ''' missing section does not affect the rest. A "Document not found" page adds nothing.
  ''' </summary>
  Private Sub GetMoreMovieData(ByVal filepath As String)
    Dim varBuffer, varData, varMarker As String
    varBuffer = Common.ReadTextFile(filepath)
    varBuffer = Replace(varBuffer, Chr(13), "", , , CompareMethod.Binary)
    varBuffer = Replace(varBuffer, Chr(10), "", , , CompareMethod.Binary)
    If InStr(varBuffer, "<b>Document not found</b>", CompareMethod.Binary) Then Exit Sub
    If sDownloadPosters = True Then
      ' When posters are enabled, an existing local poster file is linked instead of reading the
      ' page.
      If Common.FileExists(sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg") = True Then
        oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg")
      Else
        varData = varBuffer
        varMarker = "class=""posterleft"
        If InStr(varData, varMarker, CompareMethod.Binary) > 0 Then
          ' GetSubString drops the ".jpg" end marker, so the text is cut back from its last quote
          ' to the image address and ".jpg" is appended again.
          varData = Common.GetSubString(varData, varMarker, ".jpg")
          varData = Common.GetSubStringLastFirst(varData, """", "")
          If varData <> "N/A" Then
            varData = varData & ".jpg"
          End If
        Else
          varMarker = ".jpg"
          varData = Common.GetSubString(varData, "", varMarker) & varMarker
          varMarker = "http://"
          varData = Common.GetSubStringLastFirst(varData, varMarker, "")
          If varData <> "N/A" Then varData = varMarker & varData
        End If
        If varData <> "N/A" Then oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, varData)
      End If
    End If
    varData = varBuffer
    ' Both grade sections prefer the value after the ratingRating marker and fall back to the
    ' first bold text in the section.
    varData = Common.GetSubString(varData, ">The Critics:<", "</table")
    varMarker = "ratingRating"">"
    If InStr(varData, varMarker, CompareMethod.Binary) > 0 Then
      varData = Common.GetSubString(varData, varMarker, "</")
      oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, varData)
    ElseIf InStr(varData, "<b>", CompareMethod.Binary) > 0 Then
      varData = Common.GetSubString(varData, "<b>", "</b>")
      oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, varData)
    End If
    varData = varBuffer
    varData = Common.GetSubString(varData, ">Yahoo! Users:<", "</table")
    varMarker = "ratingRating"">"
    If InStr(varData, varMarker, CompareMethod.Binary) > 0 Then
      varData = Common.GetSubString(varData, varMarker, "</")
      oMediaLibrary.AddMediaValue(sTitle, USER_GRADE, varData)
    ElseIf InStr(varData, "<b>", CompareMethod.Binary) > 0 Then
      varData = Common.GetSubString(varData, "<b>", "</b>")
      oMediaLibrary.AddMediaValue(sTitle, USER_GRADE, varData)
    End If
    varData = varBuffer
    ' Release date and distributor take the text of their labelled row, with tags, non-breaking
    ' spaces and HTML text cleaned up.
    varData = Common.GetSubString(varData, "<b>Release Date:</b>", "</tr>")
    If varData <> "N/A" Then
      varData = Common.StripAnyHTML(varData)
      varData = Replace(varData, "&nbsp;", " ", , , CompareMethod.Binary)
      varData = Common.CleanUpHtmlText(varData)
      varData = Trim$(varData)
      oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, varData)
    End If
    varData = varBuffer
    varData = Common.GetSubString(varData, "<b>Distributors:</b>", "</tr>")
    If varData <> "N/A" Then
      varData = Common.StripAnyHTML(varData)
      varData = Replace(varData, "&nbsp;", " ", , , CompareMethod.Binary)
      varData = Common.CleanUpHtmlText(varData)
      varData = Trim$(varData)
      oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, varData)
    End If
    varData = varBuffer
    ' Cast is read from one of two layouts: a "Cast and Credits" block with a "Starring:" row, or
    ' an uppercase STARRING heading that runs up to the next heading tag.
    varMarker = "Cast and Credits"
    If InStr(varData, varMarker, CompareMethod.Binary) > 0 Then
      varData = Common.GetSubString(varData, varMarker, "")
      varData = Common.GetSubString(varData, "Starring:", "</tr>")
    Else
      varData = Common.GetSubString(varData, ">STARRING<", "<h")
      varData = Common.GetSubString(varData, ">", "")
      If varData <> "N/A" Then
        ' Comma spacing is normalized: ", " is collapsed, a comma directly followed by "and"
        ' becomes a plain comma, and then every comma gets one space.
        varData = Replace(varData, ", ", ",", , , CompareMethod.Binary)
        varData = Replace(varData, ",and", ",", , , CompareMethod.Binary)
        varData = Replace(varData, ",", ", ", , , CompareMethod.Binary)
      End If
    End If
    If varData <> "N/A" Then
      varData = Common.StripAnyHTML(varData)
      varData = Common.CleanUpHtmlText(varData)
      varData = Trim$(varData)
      oMediaLibrary.AddMediaValue(sTitle, STARRING, varData)
    End If
    varData = varBuffer
    ' Directors use the same two-layout parsing as the cast, with "Directed by:" and the DIRECTED
    ' BY heading.
    varMarker = "Cast and Credits"
    If InStr(varData, varMarker, CompareMethod.Binary) > 0 Then
      varData = Common.GetSubString(varData, varMarker, "")
      varData = Common.GetSubString(varData, "Directed by:", "</tr>")
    Else
      varData = Common.GetSubString(varData, ">DIRECTED BY<", "<h")
      varData = Common.GetSubString(varData, ">", "")
      If varData <> "N/A" Then
        varData = Replace(varData, ", ", ",", , , CompareMethod.Binary)
        varData = Replace(varData, ",and", ",", , , CompareMethod.Binary)
        varData = Replace(varData, ",", ", ", , , CompareMethod.Binary)
      End If
    End If
    If varData <> "N/A" Then
      varData = Common.StripAnyHTML(varData)
      varData = Common.CleanUpHtmlText(varData)
      varData = Trim$(varData)
      oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, varData)
    End If
  End Sub
  Public Sub Dispose() Implements System.IDisposable.Dispose
    ' Deletes every file in the temp folder matching "*-yna.tmp".
    Common.DeleteFileSpec(sTempFolderPath & "*-yna.tmp")
  End Sub
#End Region
End Class

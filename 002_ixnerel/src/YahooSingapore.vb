' Scrapes a Singapore movie-showtimes site for one target date and fills a MediaLibrary with
' per-theater showtimes and per-movie details. The YahooSingapore constructor builds a
' YahooSingaporeTheaterList, which downloads the cinema page into the temp folder (or reuses a
' cached copy) and pulls out theater names into the inherited asTheaterList. GetMovieData then
' reads that same cached page, cuts out each wanted theater's section, lists its titles and
' records showtimes. For titles not yet in the library it fetches a detail page and parses poster,
' dates, credits and star grades. The constructor must run before GetMovieData, and the fields
' sTitle and sTheater carry the current loop item into the helper methods.
Option Explicit On
Imports System.Web

Public Class YahooSingapore
  Inherits Yahoo_Singapore_Common_Declarations
  Implements IDisposable


  '***************'
  'Class Variables'
  '***************'
  Private Const DATE_VIEW_FORMAT As String = "MM/dd/yyyy"

  Private Const RATING As String = "Rating"
  Private Const DURATION As String = "Runtime"
  Private Const MOVIE_TIMES As String = "Times"
  Private Const RELEASE_DATE As String = "ReleaseDate"
  Private Const GENRE As String = "Genre"
  Private Const STARRING As String = "Actors"
  Private Const DIRECTOR As String = "Director"
  Private Const DISTRIBUTOR As String = "Distributor"
  Private Const CRITICS_GRADE As String = "CriticsGrade"
  Private Const USER_GRADE As String = "YahooUserGrade"

  ''' <summary>
  ''' Indexed by Date.DayOfWeek, which runs from 0 for Sunday to 6 for Saturday, so a Friday target
  ''' date picks "Friday".
  ''' </summary>
  Private DaysOfWeek() = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}

  Private oTheaterList As YahooSingaporeTheaterList
  Private oMediaLibrary As MediaLibrary
  Private oLogFile As LogFile

  Private asValidTheaters() As String

  Private sPosterImageTag As String
  Private sPosterFolderPath As String
  ''' <summary>
  ''' When False, GetMoreMovieData skips both the local poster lookup and the remote poster URL.
  ''' </summary>
  Private sDownloadPosters As Boolean

  ''' <summary>
  ''' Rebuilt by GetMovieList for each theater, in the same order as the movie cells in that
  ''' theater's HTML.
  ''' </summary>
  Private asMovieList() As String

  ''' <summary>
  ''' Set per loop pass in GetMovieData; GetMoreMovieData reads sTitle instead of taking it as a
  ''' parameter, so it must be assigned first.
  ''' </summary>
  Private sTitle As String
  Private sTheater As String

  ''' <summary>
  ''' Constructing this object already performs the theater-list download and logging, so the
  ''' instance is ready for GetMovieData.
  ''' </summary>
  Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal PostalOrCityLocation As String, ByVal ValidTheaters() As String, ByVal TargetDate As Date, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As Boolean)

    oMediaLibrary = newMediaLibrary
    oLogFile = newLogFile

    sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, False)
    asValidTheaters = ValidTheaters

    dTargetDate = TargetDate

    sPosterImageTag = PosterImageTag
    sTempFolderPath = TempFolderPath
    sPosterFolderPath = PosterFolderPath
    sDownloadPosters = DownloadPosters

    oLogFile.AddEntry("[YahooSingapore] Downloading Theater List for " & Format(dTargetDate, DATE_VIEW_FORMAT) & " ...")
    ' The theater list writes the cached cinema page that GetMovieData later reads, so both must
    ' use the same temp folder and date.
    oTheaterList = New YahooSingaporeTheaterList(sPostalOrCityLocation, dTargetDate, sTempFolderPath)
    asTheaterList = oTheaterList.GetTheaterList
    oLogFile.AddEntry("[YahooSingapore] Downloaded.")
    oLogFile.AddEntry("")

  End Sub

  Public Sub GetMovieData()

    Dim i As Integer
    Dim j As Integer
    Dim sTheaterHTML As String   'HTML containing Movies showing at the current theater
    Dim sNextMovieHTML As String
    Dim sMovieURL As String
    Dim sFilePath As String

    ' Same path that CreateTheaterList writes: temp folder, theater name prefix, date in file
    ' format and extension.
    sTheaterHTML = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)

    ' CR and LF are removed so markers that span line breaks in the page still match as one
    ' string.
    sTheaterHTML = Replace(sTheaterHTML, vbCr, "")
    sTheaterHTML = Replace(sTheaterHTML, vbLf, "")

    ' Tag names are registered before any values are added; showtimes are stored per location, the
    ' other tags per movie.
    oMediaLibrary.AddLocationTag(MOVIE_TIMES)

    oMediaLibrary.AddMediaTag(RATING)
    oMediaLibrary.AddMediaTag(DURATION)
    oMediaLibrary.AddMediaTag(sPosterImageTag)
    oMediaLibrary.AddMediaTag(RELEASE_DATE)
    oMediaLibrary.AddMediaTag(GENRE)
    oMediaLibrary.AddMediaTag(STARRING)
    oMediaLibrary.AddMediaTag(DIRECTOR)
    oMediaLibrary.AddMediaTag(DISTRIBUTOR)

    oMediaLibrary.AddMediaTag(CRITICS_GRADE)
    oMediaLibrary.AddMediaTag(USER_GRADE)

    For i = 0 To Common.UpBound(asTheaterList, 1)
      sTheater = asTheaterList(i)

      '********************************************
      'Only bother to get Theaters we want to write'
      '********************************************
      If Common.ArraySearch(asValidTheaters, sTheater) > -1 Then
        ' Only theaters found in asValidTheaters reach this point; others are skipped without
        ' fetching anything.
        oLogFile.AddEntry("Creating Movie List for """ & sTheater & """")

        '******************
        'Get Theater's HTML'
        '******************
        sNextMovieHTML = sTheaterHTML
        ' Cuts from the theater's heading to the next anchor, then each call with an empty end
        ' marker advances past one "</td>", skipping four cells so the text starts at the first
        ' movie cell.
        sNextMovieHTML = Common.GetSubString(sNextMovieHTML, """>" & sTheater & "</h1>", "<a name=")
        sNextMovieHTML = Common.GetSubString(sNextMovieHTML, "</td>", "")
        sNextMovieHTML = Common.GetSubString(sNextMovieHTML, "</td>", "")
        sNextMovieHTML = Common.GetSubString(sNextMovieHTML, "</td>", "")
        sNextMovieHTML = Common.GetSubString(sNextMovieHTML, "</td>", "")

        '*****************************
        'Get all Movie Titles for HTML'
        '*****************************
        GetMovieList(sNextMovieHTML)

        ' Relies on titles and cells lining up: sNextMovieHTML is advanced one cell per title at
        ' the bottom of the loop, so the helpers always read the current movie's cell.
        For j = 0 To Common.UpBound(asMovieList, 1)
          sTitle = asMovieList(j)
          ' The location key is the date as MM/dd/yyyy, then " - " and the weekday name, so each
          ' theater gets one dated entry per title.
          oMediaLibrary.AddLocation(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle)
          oMediaLibrary.AddLocationValue(sTheater, Format(dTargetDate, DATE_VIEW_FORMAT) & " - " & DaysOfWeek(dTargetDate.DayOfWeek), sTitle, MOVIE_TIMES, GetMovieTimes(sNextMovieHTML))

          oLogFile.AddEntry(vbTab & """" & sTitle & """")

          ' Details are fetched only the first time a title is seen; the same movie at later
          ' theaters only gets its showtimes added.
          If oMediaLibrary.MediaExists(sTitle) = False Then
            oMediaLibrary.AddMedia(sTitle)

            sMovieURL = GetNextMovieData(sNextMovieHTML)
            ' "N/A" is the not-found result of GetNextMovieData, meaning the cell has no link to
            ' follow.
            If sMovieURL <> "N/A" Then

              '**********************************
              'Get Movie's Basic Info
              '**********************************
              sFilePath = sTempFolderPath & Common.CleanUpFileName(sTitle) & TEMP_FILE_EXT
              If Common.FileExists(sFilePath) = False Then Common.SaveWebPageToFile(sFilePath, sMovieURL, True)

              GetMoreMovieData(sFilePath)
            End If
          End If

          '*******************************************
          'Seems there is no other way to move to the '
          'next tag, we could be eof, or to the next  '
          'Movie :(                                   '
          '*******************************************
          sNextMovieHTML = Common.GetSubString(sNextMovieHTML, "</td>", "")

        Next

      End If
    Next

    ' Runs the theater list's temp-file cleanup once all theaters are processed.
    oTheaterList.Dispose()
    oLogFile.AddEntry("[YahooSingapore] Completed.")
    oLogFile.AddEntry("")

  End Sub

  ''' <summary>
  ''' Finds each "mv_st_h3" … "&lt;/a&gt;" fragment in turn, keeps the text after "/\"&gt;" as the
  ''' title and appends it; the loop ends on the first "N/A". Erase clears the previous theater's
  ''' titles first.
  ''' </summary>
  Private Sub GetMovieList(ByVal moviehtml As String)
    Dim sHREF

    Erase asMovieList

    Do
      sHREF = Common.GetSubString(moviehtml, "mv_st_h3", "</a>")

      If sHREF <> "N/A" Then
        ' Drops everything through the matched fragment so the next search finds the following
        ' movie; if the fragment starts at position 10 and is 5 long, the text resumes at 15.
        moviehtml = Mid(moviehtml, InStr(moviehtml, sHREF) + Len(sHREF))

        sHREF = Common.GetSubString(sHREF, "/"">", "")


        ReDim Preserve asMovieList(Common.UpBound(asMovieList, 1) + 1)
        asMovieList(Common.UpBound(asMovieList, 1)) = sHREF
      End If
    Loop While sHREF <> "N/A"

  End Sub

  ''' <summary>
  ''' Reads only the first cell of the given text, keeps what follows "Showtimes:", strips tags and
  ''' trims the result.
  ''' </summary>
  Private Function GetMovieTimes(ByVal moviehtml As String) As String
    Dim sMovieTimes

    moviehtml = Common.GetSubString(moviehtml, "<td", "</td>")

    sMovieTimes = moviehtml
    sMovieTimes = Common.GetSubString(sMovieTimes, "Showtimes:", "")

    sMovieTimes = Common.StripAnyHTML(sMovieTimes)

    Return Trim(sMovieTimes)

  End Function

  ''' <summary>
  ''' Takes the first cell's link up to "\"#", giving a site-relative path; "N/A" is passed back
  ''' unchanged so the caller can test it.
  ''' </summary>
  Private Function GetNextMovieData(ByVal theaterhtml As String) As String
    Dim sSubString
    Dim sTag

    theaterhtml = Common.GetSubString(theaterhtml, "<td", "</td>")

    sSubString = theaterhtml
    sTag = "<a href="
    sSubString = Common.GetSubString(sSubString, sTag, """#")
    ' The extracted href is relative, so the site root is prepended.
    If sSubString <> "N/A" Then sSubString = "http://sg.movies.yahoo.com/" & sSubString

    Return sSubString
  End Function

  ''' <summary>
  ''' Each field is searched in a fresh copy of the whole page, so a missing section only skips that
  ''' one value.
  ''' </summary>
  Private Sub GetMoreMovieData(ByVal filepath As String)
    Dim sMovieHTML
    Dim sSubString
    Dim iCounter
    Dim sTag

    sMovieHTML = Common.ReadTextFile(filepath)
    sMovieHTML = Replace(sMovieHTML, vbCr, "")
    sMovieHTML = Replace(sMovieHTML, vbLf, "")

    If sDownloadPosters = True Then
      'Poster Image
      If Common.FileExists(sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg") = True Then
        oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sPosterFolderPath & Common.CleanUpFileName(sTitle) & ".jpg")

      Else
        sSubString = sMovieHTML
        sTag = "http://movies"

        'Image
        sSubString = Common.GetSubString(sSubString, sTag, ".jpg")
        If sSubString <> "N/A" Then
          sSubString = sTag & sSubString & ".jpg"
          oMediaLibrary.AddMediaValue(sTitle, sPosterImageTag, sSubString)

        End If

      End If

    End If

    'Release Date
    sSubString = sMovieHTML
    sSubString = Common.GetSubString(sSubString, "<b>Release Date:</b>", "</tr>")
    If sSubString <> "N/A" Then
      sSubString = Common.StripAnyHTML(sSubString)

      oMediaLibrary.AddMediaValue(sTitle, RELEASE_DATE, Trim(sSubString))
    End If

    'Movie Genre
    sSubString = sMovieHTML
    ' Unlike the other fields, stripping and splitting run before the "N/A" check.
    sSubString = Common.GetSubString(sSubString, "<b>Details:</b>", "</tr>")

    sSubString = Common.StripAnyHTML(sSubString)
    sSubString = Common.GetSubStringLastFirst(sSubString, ",", "")    'Coz we only want one Genre

    If sSubString <> "N/A" Then
      oMediaLibrary.AddMediaValue(sTitle, GENRE, Trim(sSubString))
    End If


    'Starring
    sSubString = sMovieHTML
    sSubString = Common.GetSubString(sSubString, "<b>Starring:</b>", "</tr>")

    If sSubString <> "N/A" Then
      sSubString = Common.StripAnyHTML(sSubString)

      sSubString = Replace(sSubString, "&nbsp;", " ")
      ' Removes the "[full cast]" link text left behind after the tags are stripped.
      sSubString = Replace(sSubString, "[full cast]", " ")

      oMediaLibrary.AddMediaValue(sTitle, STARRING, Trim(sSubString))
    End If

    'Directed By:
    sSubString = sMovieHTML
    sSubString = Common.GetSubString(sSubString, "<b>Directed by:</b>", "</tr>")

    If sSubString <> "N/A" Then
      sSubString = Common.StripAnyHTML(sSubString)

      sSubString = Replace(sSubString, "&nbsp;", " ")

      oMediaLibrary.AddMediaValue(sTitle, DIRECTOR, Trim(sSubString))
    End If
    
    'Distributor
    sSubString = sMovieHTML
    sSubString = Common.GetSubString(sSubString, "<b>Local Distributors:</b>", "</tr>")

    If sSubString <> "N/A" Then
      sSubString = Common.StripAnyHTML(sSubString)
      oMediaLibrary.AddMediaValue(sTitle, DISTRIBUTOR, Trim(sSubString))
    End If

    'Critic Grade
    sSubString = sMovieHTML
    ' Counts "s_on.gif" star images in the block, cutting past each match; four images store
    ' "4/5", and zero stores nothing.
    sSubString = Common.GetSubString(sSubString, "<b>FILMINK</b>", "</table>")
    If sSubString <> "N/A" Then
      iCounter = 0
      sTag = "s_on.gif"
      Do While InStr(sSubString, sTag) > 0

        iCounter = iCounter + 1
        sSubString = Common.GetSubString(sSubString, sTag, "")
      Loop

      If iCounter > 0 Then
        oMediaLibrary.AddMediaValue(sTitle, CRITICS_GRADE, iCounter & "/5")
      End If
    End If

    'User Grade
    sSubString = sMovieHTML
    ' Same star count as the critics grade, limited to the row that follows the "User Reviews"
    ' cell.
    sSubString = Common.GetSubString(sSubString, ">User Reviews</td>", "</tr>")
    If sSubString <> "N/A" Then
      iCounter = 0
      sTag = "s_on.gif"
      Do While InStr(sSubString, sTag) > 0

        iCounter = iCounter + 1
        sSubString = Common.GetSubString(sSubString, sTag, "")
      Loop

      If iCounter > 0 Then
        oMediaLibrary.AddMediaValue(sTitle, USER_GRADE, iCounter & "/5")
      End If
    End If

  End Sub

  ''' <summary>
  ''' Removes the cached per-movie pages that match "*-ya.tmp" in the temp folder.
  ''' </summary>
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Common.DeleteFileSpec(sTempFolderPath & "*-ya.tmp")

  End Sub

End Class

''' <summary>
''' Downloads or reuses the cinema page for one date and extracts its theater names for
''' YahooSingapore.
''' </summary>
Public Class YahooSingaporeTheaterList
  Inherits Yahoo_Singapore_Common_Declarations
  Implements IDisposable


  '***************************************************************************'
  Private Const DATE_URL_FORMAT As String = "yyyy-MM-dd"

  ''' <summary>
  ''' The page is fetched and parsed inside the constructor, so GetTheaterList has data right away.
  ''' </summary>
  Public Sub New(ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)

    sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, False)

    dTargetDate = TargetDate
    sTempFolderPath = TempFolderPath

    CreateTheaterList()
  End Sub

  ''' <summary>
  ''' Downloads only when no cached file exists. Tomorrow maps to "-tomorrow" and two days ahead to
  ''' "-day-after-tomorrow"; any other date leaves sDateURL empty, so the base cinemas page is
  ''' requested.
  ''' </summary>
  Private Sub CreateTheaterList()
    Dim sDateURL
    Dim stheaterhtml
    Dim sTheater

    If Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) = False Then

      If dTargetDate = Today.AddDays(1) Then sDateURL = "-tomorrow"
      If dTargetDate = Today.AddDays(2) Then sDateURL = "-day-after-tomorrow"

      Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://sg.movies.yahoo.com/Showtimes/cinemas" & sDateURL, True)

    End If

    stheaterhtml = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
    ' Limits parsing to the region between ">Date:<" and the next "<table", where the theater
    ' links are.
    stheaterhtml = Common.GetSubString(stheaterhtml, ">Date:<", "<table")

    Do
      ' Advances past the next "a href=" and reads the link text between "\">" and "</a>" as the
      ' theater name.
      stheaterhtml = Common.GetSubString(stheaterhtml, "a href=", "")
      sTheater = Common.GetSubString(stheaterhtml, """>", "</a>")

      If sTheater <> "N/A" Then
        ReDim Preserve asTheaterList(Common.UpBound(asTheaterList, 1) + 1)
        asTheaterList(Common.UpBound(asTheaterList, 1)) = sTheater
      End If
    Loop While sTheater <> "N/A"

  End Sub

  ''' <summary>
  ''' Returns the inherited array itself, not a copy.
  ''' </summary>
  Public Function GetTheaterList() As String()
    Return asTheaterList
  End Function

  ''' <summary>
  ''' Deletes the cached theater pages matching "YahooSingapore-*.tmp".
  ''' </summary>
  Public Overloads Sub Dispose() Implements IDisposable.Dispose
    Common.DeleteFileSpec(sTempFolderPath & "YahooSingapore-*.tmp")
  End Sub


End Class

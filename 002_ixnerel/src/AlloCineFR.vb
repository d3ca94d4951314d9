' Scrapes one city's cinema listings for a single target date into a MediaLibrary. The constructor
' stores the settings and at once downloads the city's theater names and codes through
' AlloCineFRTheaterList. GetMovieData registers the tags and walks every listed theater that also
' appears in the valid-theater list. For each one it caches the theater page as a temp file, gets
' titles and film codes from GetMovieList and showtimes from GetMovieTimes, and calls
' GetMoreMovieData for titles not yet in the library. sTheater and sTitle are instance state set
' by those loops and read by the helpers, so the helpers rely on being called from inside
' GetMovieData.
#Region " Option Statements "

Option Explicit On

#End Region

#Region " Imports "

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Xml.XPath
Imports System.Web.HttpUtility

#End Region

	
Public Class AlloCineFR : Inherits AlloCine_FR_Common_Declarations : Implements IDisposable
	
#Region " Class Constants "
	
	''' <summary>
	''' Day and month padded to two digits with a four-digit year; the same string is the date key
	''' of every location row and appears in log lines.
	''' </summary>
	Const DATE_VIEW_FORMAT As String = "dd/MM/yyyy"
	''' <summary>
	''' MOVIE_TIMES is the only location-level tag; the other names below are media-level tags
	''' registered at the start of GetMovieData.
	''' </summary>
	Const MOVIE_TIMES As String = "Times"
	Const CRITICS_GRADE As String = "CriticsGrade"
	Const DIRECTOR As String = "Director"
	Const STARRING As String = "Actors"
	Const RELEASE_DATE As String = "ReleaseDate"
	Const GENRE As String = "Genre"
	Const DISTRIBUTOR As String = "Distributor"
	Const PLOT_OUTLINE As String = "PlotSummary"
	Const DURATION As String = "Runtime"
	Const TEMP_FILE_EXT1 As String = "-act1.tmp"
	Const TEMP_FILE_EXT2 As String = "-act2.tmp"
	Const TRAILER_AVAILABLE As String = "Trailer"
	
#End Region
	
#Region " Class Variables "
	
	''' <summary>
	''' Created in the constructor and disposed at the end of GetMovieData.
	''' </summary>
	Private oTheaterList As AlloCineFRTheaterList
	
	Private oMediaLibrary As MediaLibrary
	Private oLogFile As LogFile
	''' <summary>
	''' Theater names to scrape; a theater is processed only when its name matches an entry exactly.
	''' </summary>
	Private asValidTheaters As String()
	Private sPosterImageTag As String
	Private sPosterFolderPath As String
	''' <summary>
	''' When false, no poster value is stored at all; when true, either a local poster path or the
	''' page's image address is stored.
	''' </summary>
	Private sDownloadPosters As Boolean
	Private sTrailerMovieTag As String
	Private sTrailerFolderPath As String
	''' <summary>
	''' When true, trailers are downloaded as .flv files; when false, only the trailer address is
	''' stored.
	''' </summary>
	Private sDownloadFile As Boolean
	
	''' <summary>
	''' Parallel to asMovieUrl: index j holds a title and its film code. GetMovieList rebuilds both
	''' for each theater.
	''' </summary>
	Private asMovieList As String()
	Private asMovieUrl As String()
	''' <summary>
	''' Current title and theater, set by the loops in GetMovieData and used as keys by
	''' GetMoreMovieData.
	''' </summary>
	Private sTitle As String
	Private sTheater As String
	
#End Region
	
#Region " Class Methods "
	
	''' <summary>
	''' The constructor hits the network, because the theater list is fetched here rather than in
	''' GetMovieData.
	''' </summary>
	Public Sub New _
		( _
		ByRef newMediaLibrary As MediaLibrary, _
		ByRef newLogFile As LogFile, _
		ByVal CityLocation As String, _
		ByVal ValidTheaters As String(), _
		ByVal TargetDate As Date, _
		ByVal PosterImageTag As String, _
		ByVal TrailerMovieTag As String, _
		ByVal TempFolderPath As String, _
		ByVal PosterFolderPath As String, _
		ByVal DownloadPosters As Boolean, _
		ByVal TrailerFolderPath As String, _
		ByVal DownloadTrailers As Boolean _
		)
		
		Me.oMediaLibrary = newMediaLibrary
		Me.oLogFile = newLogFile
		Me.sCityLocation = CityLocation
		Me.asValidTheaters = ValidTheaters
		Me.dTargetDate = TargetDate
		Me.sPosterImageTag = PosterImageTag
		Me.sTempFolderPath = TempFolderPath
		Me.sPosterFolderPath = PosterFolderPath
		Me.sDownloadPosters = DownloadPosters
		Me.sTrailerMovieTag = TrailerMovieTag
		Me.sTempFolderPath = TempFolderPath
		Me.sTrailerFolderPath = TrailerFolderPath
		Me.sDownloadFile = DownloadTrailers
		
		
		Me.oLogFile.AddEntry _
		( _
		"[AlloCineFR] " & _
		"Downloading Theater List for " & _
		Format(Me.dTargetDate, DATE_VIEW_FORMAT) & " ..." _
		)
		
		' Names and codes come back as parallel arrays, so index i in GetMovieData pairs a theater
		' name with its code.
		Me.oTheaterList = New AlloCineFRTheaterList(Me.sCityLocation, Me.sTempFolderPath)
		Me.asTheaterList = Me.oTheaterList.GetTheaterList()
		Me.asTheaterCodeList = Me.oTheaterList.GetTheaterCodeList()
		
		Me.oLogFile.AddEntry("[AlloCineFR] Downloaded.")
		Me.oLogFile.AddEntry("")
		
	End Sub
	
	Public Sub GetMovieData()
		' Tags are registered before any values are added for them.
		Me.oMediaLibrary.AddLocationTag(MOVIE_TIMES)
		Me.oMediaLibrary.AddMediaTag(CRITICS_GRADE)
		Me.oMediaLibrary.AddMediaTag(Me.sPosterImageTag)
		Me.oMediaLibrary.AddMediaTag(DIRECTOR)
		Me.oMediaLibrary.AddMediaTag(STARRING)
		Me.oMediaLibrary.AddMediaTag(Me.sTrailerMovieTag)
		Me.oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)
		Me.oMediaLibrary.AddMediaTag(RELEASE_DATE)
		Me.oMediaLibrary.AddMediaTag(GENRE)
		Me.oMediaLibrary.AddMediaTag(DISTRIBUTOR)
		Me.oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
		Me.oMediaLibrary.AddMediaTag(DURATION)
		
		Dim sTheaterMovieUrl As String
		Dim i As Integer
		Dim j As Integer
		Dim sTheaterHTML As String
		
		For i = 0 To Common.UpBound(Me.asTheaterList, 1)
			Me.sTheater = Me.asTheaterList(i)
			'Check that theater is a valid one.
			If Not Common.ArraySearch(Me.asValidTheaters, Me.sTheater) > -1 Then
				Continue For
			End If
			
			Me.oLogFile.AddEntry("Creating Movie List for " & Chr(34) & Me.sTheater & Chr(34))
			'Check if temp file is already downloaded.
			If Not Common.FileExists( _
				Me.sTempFolderPath & _
				THEATER_TEMP_NAME & _
				Format(Me.dTargetDate, DATE_FILE_FORMAT) & "-" & _
				Me.asTheaterCodeList(i) & TEMP_FILE_EXT) _
				Then
				'Save to temp file.
				Common.SaveWebPageToFile ( _
				Me.sTempFolderPath & _
				THEATER_TEMP_NAME & _
				Format(Me.dTargetDate, DATE_FILE_FORMAT) & "-" & _
				Me.asTheaterCodeList(i) & TEMP_FILE_EXT, _
				"http://www.allocine.fr/seance/salle_gen_csalle=" & asTheaterCodeList(i) & ".html", _
				False _
				)
			End If
			
			'Load theater temp file.
			sTheaterHTML = Common.ReadTextFile _
			( _
			Me.sTempFolderPath & _
			THEATER_TEMP_NAME & _
			Format(Me.dTargetDate, DATE_FILE_FORMAT) & "-" & _
			Me.asTheaterCodeList(i) & TEMP_FILE_EXT _
			)
			
			'Remove unnecessary stuff
			sTheaterHTML = Replace(sTheaterHTML, vbCr, "")
			' Removing CR and LF lets the multi-tag markers used by the parsers match even where
			' the page broke lines between tags.
			sTheaterHTML = Replace(sTheaterHTML, vbLf, "")
			
			' Fills asMovieList and asMovieUrl for this theater.
			Me.GetMovieList(sTheaterHTML)
			
			For j = 0 To Common.UpBound(Me.asMovieList, 1)
				Me.sTitle = Me.asMovieList(j)
				If Me.GetMovieTimes(sTheaterHTML, Me.asMovieUrl(j)) = "N/A" Then Continue For ' no showing on this day: no row
				' A location row is keyed by theater, formatted date and title, and its times are
				' stored under MOVIE_TIMES.
				Me.oMediaLibrary.AddLocation(Me.sTheater, Format(Me.dTargetDate, DATE_VIEW_FORMAT), Me.sTitle)
				Me.oMediaLibrary.AddLocationValue _
					( _
					Me.sTheater, _
					Format(Me.dTargetDate, DATE_VIEW_FORMAT), _
					Me.sTitle, MOVIE_TIMES, _
					Me.GetMovieTimes(sTheaterHTML, Me.asMovieUrl(j)) _
					)
				Me.oLogFile.AddEntry(Chr(9) & Chr(34) & Me.sTitle & Chr(34))
				'check if media already exists before adding info
				If Not Me.oMediaLibrary.MediaExists(Me.sTitle) Then
					Me.oMediaLibrary.AddMedia(Me.sTitle)
					
					Dim sMoviePagePath As String
					sTheaterMovieUrl = ("http://www.allocine.fr/film/fichefilm_gen_cfilm=" & Me.asMovieUrl(j) & ".html")
					' The film page is cached by cleaned title, not by film code, so two titles
					' that clean to the same name share one file.
					sMoviePagePath = Me.sTempFolderPath & Common.CleanUpFileName(Me.sTitle) & TEMP_FILE_EXT
					If Not Common.FileExists(sMoviePagePath) Then
						Common.SaveWebPageToFile(sMoviePagePath, sTheaterMovieUrl, False)
					End If
					Me.GetMoreMovieData(sMoviePagePath, Me.asMovieUrl(j))
				End If
			Next
		Next
		Me.oTheaterList.Dispose()
		
		Me.oLogFile.AddEntry("[AlloCineFR] Completed.")
		Me.oLogFile.AddEntry("")
		
	End Sub
	
	''' <summary>
	''' Narrows the page to the film list section, then repeatedly takes the next fragment between
	''' "&lt;li&gt;" and "&lt;/a&gt;&lt;/li&gt;". The title is that fragment with HTML stripped, and
	''' the code is the text between href="# and " class. For example, &lt;a href="#12345"
	''' class="x"&gt;Titre gives "Titre" and "12345". The loop stops when GetSubString returns
	''' "N/A".
	''' </summary>
	Private Sub GetMovieList(ByVal moviehtml As String)
		'Clear current movielist
		Me.asMovieList = Nothing
		Me.asMovieUrl = Nothing
		'============================ Strip unnecessary code
		moviehtml = Common.GetSubString(moviehtml, _
			"<tr><td width=""220"" valign=""top"">", "</td></tr></table><script")
		'Get all movie titles,url
		Dim sList As String
		Do
			sList = Common.GetSubString(moviehtml, "<li>", "</a></li>")
			If sList <> "N/A" Then
				' title
				Dim sTitle As String = sList
				sTitle = Common.StripAnyHTML(sTitle).Trim()
				sTitle = Common.CleanUpHtmlText(sTitle)
				ReDim Preserve Me.asMovieList(Common.UpBound(Me.asMovieList, 1) + 1)
				Me.asMovieList(Common.UpBound(Me.asMovieList, 1)) = sTitle
				' Url
				ReDim Preserve Me.asMovieUrl(Common.UpBound(Me.asMovieUrl, 1) + 1)
				Me.asMovieUrl(Common.UpBound(Me.asMovieUrl, 1)) = Common.GetSubString(sList, "<a href=""#", """ class").Trim()
				' Cutting the page just past the fragment's first occurrence makes the next
				' GetSubString find the following item.
				moviehtml = Mid(moviehtml, InStr(moviehtml, sList) + Len(sList))
			End If
		Loop While sList <> "N/A"
	End Sub
	
	''' <summary>
	''' Finds the film's block through its "&amp;cfilm=&lt;code&gt;.html" link, then the hidden div
	''' for the target weekday numbered by DayOfWeekFR, then the text after the first bold rollover
	''' link, with HTML stripped. A missing marker yields "N/A", which GetMovieData reads as no
	''' showing.
	''' </summary>
	Private Function GetMovieTimes(ByVal moviehtml As String, ByVal moviecode As String) As String
		'============================ Strip unnecessary code
		Dim sTimes As String = Common.GetSubString(moviehtml, "&cfilm=" & moviecode & ".html", "</div></td></tr></table></td></tr><tr>")
		Dim sDay As Object = DayOfWeekFR(Me.dTargetDate.DayOfWeek)
		sTimes = Common.GetSubString(sTimes, "_jour" & sDay & """  style=""display:none;padding", "</div></h")
		'Did I reach beyond the menu part? if so, take the whole thing.
		If sTimes.IndexOf("div_seance") > 0 Then
			sTimes = Common.GetSubString(sTimes, "", "</h5")
		End If
		
		sTimes = Common.GetSubString(sTimes, "onMouseOut=""endRollover();""><b>", "")
		sTimes = Common.StripAnyHTML(sTimes)
		' Showtimes joined by "&nbsp;|" become comma separated, e.g. "14:00&nbsp;|16:30" gives
		' "14:00,16:30".
		sTimes = Replace(sTimes, "&nbsp;|", ",")
		
		Return sTimes
	End Function
	
	''' <summary>
	''' Numbers the days Sunday 1 through Saturday 7. A Wednesday gives 4, so GetMovieTimes looks
	''' for "_jour4".
	''' </summary>
	Private Function DayOfWeekFR(ByVal day As DayOfWeek) As Integer
		Select Case day
			Case DayOfWeek.Monday
				Return 2
			Case DayOfWeek.Tuesday
				Return 3
			Case DayOfWeek.Wednesday
				Return 4
			Case DayOfWeek.Thursday
				Return 5
			Case DayOfWeek.Friday
				Return 6
			Case DayOfWeek.Saturday
				Return 7
			Case DayOfWeek.Sunday
				Return 1
		End Select
	End Function
	
	''' <summary>
	''' Reads the cached film page and extracts each field independently from the whole page between
	''' fixed markers. A field whose marker is absent ("N/A") is simply not stored, so one missing
	''' section never blocks the others. Values are keyed by the current sTitle.
	''' </summary>
	Private Sub GetMoreMovieData(ByVal filepath As String, ByVal moviecode As String)
		Dim sMovieHTML As String = Common.ReadTextFile(filepath)
		'Remove unnecessary stuff
		sMovieHTML = Replace(sMovieHTML, vbCr, "")
		sMovieHTML = Replace(sMovieHTML, vbLf, "")
		
		Dim sValue As String
		' poster
		If Me.sDownloadPosters Then
			' An existing local poster named after the cleaned title is preferred. Otherwise the
			' image address from the page is stored; no poster is downloaded here.
			If Common.FileExists(Me.sPosterFolderPath & Common.CleanUpFileName(Me.sTitle) & ".jpg") Then
				Me.oMediaLibrary.AddMediaValue(Me.sTitle, Me.sPosterImageTag, (Me.sPosterFolderPath & Common.CleanUpFileName(Me.sTitle) & ".jpg"))
			Else
				sValue = sMovieHTML
				sValue = Common.GetSubString(sValue, "<td valign=""top"" width=""120""><img src=""", """ border")
				If sValue <> "N/A" Then
					Me.oMediaLibrary.AddMediaValue(Me.sTitle, Me.sPosterImageTag, sValue)
				End If
			End If
		End If
		' Title alias /aka
		sValue = sMovieHTML
		' The original title is added as an alias of the listed title, not as a tag value.
		sValue = Common.GetSubString(sValue, "<h3 class=""SpProse"">Titre original :", "</h3></div>")
		If sValue <> "N/A" Then
			sValue = Common.StripAnyHTML(sValue).Trim()
			Me.oMediaLibrary.AddMediaAlias(Me.sTitle, Common.CleanUpHtmlText(Trim(sValue)))
		End If
		' plot summary
		sValue = sMovieHTML
		sValue = Common.GetSubString(sValue, "Synopsis</h2></td>", "</div></td>")
		If sValue <> "N/A" Then
			' Only the text after the first <h4> inside the synopsis section is kept.
			sValue = Common.GetSubString(sValue, "<h4>", "")
			sValue = Common.StripAnyHTML(sValue)
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, PLOT_OUTLINE, Common.CleanUpHtmlText(Trim(sValue)))
		End If
		
		' director
		sValue = sMovieHTML
		sValue = Common.GetSubString(sValue, "<h3 class=""SpProse"">Réalisé par ", "</h3></div>")
		If sValue <> "N/A" Then
			sValue = Common.StripAnyHTML(sValue).Trim()
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, DIRECTOR, Common.CleanUpHtmlText(Trim(sValue)))
		End If
		' Actors
		sValue = sMovieHTML
		sValue = Common.GetSubString(sValue, "<h3 class=""SpProse"">Avec ", "&nbsp;&nbsp;<img")
		If sValue <> "N/A" Then
			sValue = Common.StripAnyHTML(sValue).Trim()
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, STARRING, Common.CleanUpHtmlText(Trim(sValue)))
		End If
		' duration
		sValue = sMovieHTML
		sValue = Common.GetSubString(sValue, "<h3 class=""SpProse"">Durée :", "</h3>")
		If sValue <> "N/A" Then
			' &nbsp; is removed before stripping so that the stored runtime carries no entity
			' text.
			sValue = Replace(sValue, "&nbsp;", "")
			sValue = Common.StripAnyHTML(sValue).Trim()
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, DURATION, Common.CleanUpHtmlText(Trim(sValue)))
		End If
		'genre
		sValue = sMovieHTML
		sValue = Common.GetSubString(sValue, "<h3 class=""SpProse"">Genre :", "</h3>")
		If sValue <> "N/A" Then
			sValue = Replace(sValue, "&nbsp;", "")
			sValue = Common.StripAnyHTML(sValue).Trim()
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, GENRE, Common.CleanUpHtmlText(Trim(sValue)))
		End If
		' distributor
		sValue = sMovieHTML
		sValue = Common.GetSubString(sValue, "<h3 class=""SpProse"">Distribué par ", "</h3></div>")
		If sValue <> "N/A" Then
			sValue = Common.StripAnyHTML(sValue).Trim()
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, DISTRIBUTOR, Common.CleanUpHtmlText(Trim(sValue)))
		End If
		'critics grade
		sValue = sMovieHTML
		sValue = Common.GetSubString(sValue, "Spectateurs</a></h5></td>", "</td></tr>")
		If sValue <> "N/A" Then
			' The star class suffix becomes a grade out of four; for example, class="etoile_3"
			' gives "3/4".
			sValue = Common.GetSubString(sValue, "class=""etoile_", """")
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, CRITICS_GRADE, Trim(sValue) & "/4")
		End If
		
		' Holds the image path from block 0, the fallback when no block has a French trailer.
		Dim sFirstBlockJPG As String = "N/A"
		
		' from options list try to get framed title bloc of french trailer preference.
		sValue = sMovieHTML
		' Checks trailer blocks 0, 1 and 2 in turn and takes the first whose link text names
		' French. If none does, it falls back to block 0's image fragment. If that is also
		' missing, no trailer is recorded.
		sValue = Common.GetSubString(sValue, "<!-- debut bloc 0 -->", "<!-- fin bloc 0 -->")
		Dim sJPG As String = Common.GetSubString(sValue, "img5.allocine.fr/acmedia/medias/nmedia/", "</a>")
		If sJPG.IndexOf("(Français)") > 0 Then
			sJPG = Common.GetSubString(sValue, "img5.allocine.fr/acmedia/medias/nmedia/", ".jpg")
		Else
			' Get Second bloc if no trailers in French on first
			sFirstBlockJPG = Common.GetSubString(sValue, "img5.allocine.fr/acmedia/medias/nmedia/", ".jpg")
			sValue = sMovieHTML
			sValue = Common.GetSubString(sValue, "<!-- debut bloc 1 -->", "<!-- fin bloc 1 -->")
			sJPG = Common.GetSubString(sValue, "img5.allocine.fr/acmedia/medias/nmedia/", "</a>")
			If sJPG.IndexOf("Français") > 0 Then
				sJPG = Common.GetSubString(sValue, "img5.allocine.fr/acmedia/medias/nmedia/", ".jpg")
			Else
				sValue = sMovieHTML
				sValue = Common.GetSubString(sValue, "<!-- debut bloc 2 -->", "<!-- fin bloc 2 -->")
				sJPG = Common.GetSubString(sValue, "img5.allocine.fr/acmedia/medias/nmedia/", "</a>")
				If sJPG.IndexOf("Français") > 0 Then
					sJPG = Common.GetSubString(sValue, "img5.allocine.fr/acmedia/medias/nmedia/", ".jpg")
				Else
					sJPG = sFirstBlockJPG
				End If
			End If
		End If
		If sJPG <> "N/A" Then
			'find trailer using jpg file reference
			sJPG = "http://hd.fr.mediaplayer.allocine.fr/nmedia/" & sJPG & "_hd.flv"
			' Download Movie block
			If Me.sDownloadFile Then
				' An existing trailer file is reused without downloading again.
				If Common.FileExists(Me.sTrailerFolderPath & Common.CleanUpFileName(Me.sTitle) & ".flv") Then
					Me.oMediaLibrary.AddMediaValue(Me.sTitle, Me.sTrailerMovieTag, Me.sTrailerFolderPath & Common.CleanUpFileName(Me.sTitle) & ".flv")
					Me.oMediaLibrary.AddMediaValue(Me.sTitle, TRAILER_AVAILABLE, "Yes")
				Else
					Common.SaveWebBinaryToFile (Me.sTrailerFolderPath & Common.CleanUpFileName(Me.sTitle) & ".flv", sJPG)
					' Availability is decided by whether the file exists after the download
					' attempt, so a failed download records "No" and no trailer path.
					If Common.FileExists(Me.sTrailerFolderPath & Common.CleanUpFileName(Me.sTitle) & ".flv") Then
						Me.oMediaLibrary.AddMediaValue(Me.sTitle, Me.sTrailerMovieTag, Me.sTrailerFolderPath & Common.CleanUpFileName(Me.sTitle) & ".flv")
						Me.oMediaLibrary.AddMediaValue(Me.sTitle, TRAILER_AVAILABLE, "Yes")
					Else
						Me.oMediaLibrary.AddMediaValue(Me.sTitle, TRAILER_AVAILABLE, "No")
					End If
				End If
			Else
				' Without downloading, the trailer address is stored and marked available without
				' checking that it exists.
				Me.oMediaLibrary.AddMediaValue(Me.sTitle, Me.sTrailerMovieTag, sJPG)
				Me.oMediaLibrary.AddMediaValue(Me.sTitle, TRAILER_AVAILABLE, "Yes")
			End If
		Else
			Me.oMediaLibrary.AddMediaValue(Me.sTitle, TRAILER_AVAILABLE, "No")
		End If
		
	End Sub
	
#End Region
	
#Region " IDisposable Support "
	
	''' <summary>
	''' Deletes every file in the temp folder matching the wildcard, including files left by earlier
	''' runs, not only those from this instance.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		' Deletes Theater Temp files.
		Common.DeleteFileSpec(Me.sTempFolderPath & "*-allocinefr.tmp")
	End Sub
	
#End Region
	
End Class

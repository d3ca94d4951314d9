''' <summary>
''' Fills trailer and poster tags in a media library by scraping web search results. Each class does
''' all its work in its constructor: it walks the library's titles, fetches a search page and then a
''' detail page, and writes what it finds as media values. Fetched pages are cached in the temp
''' folder under names built from the cleaned title plus a class-specific suffix, so a title's pages
''' are downloaded only if the cache file is missing. Dispose deletes every cache file with that
''' suffix, so callers should dispose only after the constructor returns.
''' </summary>
Public Class MsnGermanTrailers
    Implements IDisposable

    'CLASS VARIABLE DECLARATIONS====================================================================
    Private Const DEBUG_ON As Boolean = False
    Private Const SOURCE_LABEL As String = "[MsnGermanTrailers]"
    Private Const TEMP_FILE_EXT1 As String = "-mgt1.tmp"
    Private Const TEMP_FILE_EXT2 As String = "-mgt2.tmp"
    Private Const TRAILER_AVAILABLE As String = "Trailer"

    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    ''' <summary>
    ''' Tag whose value is either the remote trailer link or the local .asx path, depending on
    ''' sDownloadFile.
    ''' </summary>
    Private sTrailerMovieTag As String
    Private sTempFolderPath As String
    Private sTrailerFolderPath As String
    ''' <summary>
    ''' When True, trailers are saved as .asx files in sTrailerFolderPath and the tag gets the local
    ''' path; when False, only the link is stored.
    ''' </summary>
    Private sDownloadFile As Boolean
    ''' <summary>
    ''' Chooses whether GetQualityLink looks for "adsl" or "isdn" in candidate links.
    ''' </summary>
    Private sHighQuality As Boolean
    ''' <summary>
    ''' Set by GetTrailer so the title used for the temp and .asx file names is the full title,
    ''' including any " (OmU)" suffix.
    ''' </summary>
    Private sMovieTitle As String



    'CLASS CONSTRUCTOR/DESTRUCTOR METHODS===========================================================
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal TrailerMovieTag As String, ByVal TempFolderPath As String, ByVal TrailerFolderPath As String, ByVal DownloadFile As Boolean, ByVal HighQuality As Boolean)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sTrailerMovieTag = TrailerMovieTag
        sTempFolderPath = TempFolderPath
        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadFile
        sHighQuality = HighQuality

        ' Both tags are registered before any values are added, so every title that gets processed
        ' below can receive them.
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)

        oLogFile.AddEntry("[MsnGermanTrailers] Searching for trailers ...")

        Dim iPtr As Object
        Dim aMovieNames As Object = oMediaLibrary.GetMediaNames()
        Dim sTrailerLink As Object

        For iPtr = 0 To UpBound(aMovieNames, 1)
            ' Only titles whose trailer tag is still empty are processed, so a title tagged on an
            ' earlier run is skipped entirely.
            If oMediaLibrary.GetMediaValue(aMovieNames(iPtr), sTrailerMovieTag) = "" Then
                oLogFile.AddEntry("" & vbTab & """" & aMovieNames(iPtr) & """")

                ' In download mode an existing .asx file makes a web lookup unnecessary, so
                ' GetTrailer is not called and sTrailerLink is not set for this title.
                If (sDownloadFile = True) AndAlso (FileExists(sTrailerFolderPath & CleanUpFileName(aMovieNames(iPtr)) & ".asx") = True) Then
                    'Don't check for trailer if we already have one and this is a download operation
                Else
                    sTrailerLink = GetTrailer(aMovieNames(iPtr))
                End If

                ' In download mode the outcome is judged by whether the .asx file now exists, not
                ' by the returned link, so a previously downloaded file still yields "Yes".
                If sDownloadFile = True Then
                    If FileExists(sTrailerFolderPath & CleanUpFileName(aMovieNames(iPtr)) & ".asx") = True Then 'the file has been successfuly retrieved
                        oMediaLibrary.AddMediaValue(aMovieNames(iPtr), sTrailerMovieTag, sTrailerFolderPath & CleanUpFileName(aMovieNames(iPtr)) & ".asx")
                        oMediaLibrary.AddMediaValue(aMovieNames(iPtr), TRAILER_AVAILABLE, "Yes")
                    Else
                        oMediaLibrary.AddMediaValue(aMovieNames(iPtr), TRAILER_AVAILABLE, "No")
                    End If
                Else
                    ' "N/A" is the not-found marker that GetTrailer returns when any scraping step
                    ' fails.
                    If sTrailerLink <> "N/A" Then
                        oMediaLibrary.AddMediaValue(aMovieNames(iPtr), sTrailerMovieTag, sTrailerLink)
                        oMediaLibrary.AddMediaValue(aMovieNames(iPtr), TRAILER_AVAILABLE, "Yes")
                    Else
                        oMediaLibrary.AddMediaValue(aMovieNames(iPtr), TRAILER_AVAILABLE, "No")
                    End If
                End If
            End If
        Next

        oLogFile.AddEntry("[MsnGermanTrailers] Completed.")
        oLogFile.AddEntry("")

    End Sub

    'CLASS PRIVATE PROPERTIES/METHODS=================================================================
    Private Function GetTrailer(ByVal movietitle As String) As String
        Dim sFilePath1, sFilePath2, sTempString, sTrailer

        sMovieTitle = movietitle
        sTempString = sMovieTitle

        ' The " (OmU)" suffix is cut off only for the search term; the file names below still use
        ' the full title.
        If InStr(sTempString, " (OmU)") > 0 Then
            sTempString = GetSubString(sTempString, "", " (OmU)")
        End If

        sFilePath1 = (sTempFolderPath & CleanUpFileName(sMovieTitle) & TEMP_FILE_EXT1)
        sFilePath2 = (sTempFolderPath & CleanUpFileName(sMovieTitle) & TEMP_FILE_EXT2)

        ' Stays "N/A" unless both the popup link and the quality link are found and the final URL
        ' contains "&url=" and ".asx".
        sTrailer = "N/A"

        ' The search result page is fetched only when no cached copy exists, so repeated runs
        ' before Dispose reuse it.
        If FileExists(sFilePath1) = False Then
            SaveWebPageToFile(sFilePath1, "http://spezial.cinema.msn.de/trailer/?search=" & CleanUpURL(sTempString), True)
        End If

        sTempString = GetPopUpLink(sFilePath1)


        If sTempString <> "N/A" Then
            If FileExists(sFilePath2) = False Then
                SaveWebPageToFile(sFilePath2, sTempString, True)
            End If

            sTempString = GetQualityLink(sFilePath2)

            If sTempString <> "N/A" Then
                sTrailer = ExtractTrailerLink(sTempString)
            End If
        End If

        ' Writes the .asx file only in download mode and only when a trailer URL was extracted;
        ' otherwise nothing is saved.
        If (sTrailer = "N/A") OrElse (sDownloadFile = False) Then
        Else
            SaveWebBinaryToFile(sTrailerFolderPath & CleanUpFileName(sMovieTitle) & ".asx", sTrailer)
        End If

        Return sTrailer

    End Function

    ''' <summary>
    ''' Cuts the page text off at the "&gt;Trailer starten&lt;" marker, then pulls the popup('...')
    ''' argument out of the remaining text, which is the URL of the trailer detail page.
    ''' </summary>
    Private Function GetPopUpLink(ByVal filepath As String) As String
        Dim sTempString As String = ReadTextFile(filepath)

        sTempString = GetSubStringFirstLast(sTempString, "", ">Trailer starten<")
        sTempString = GetSubStringLastFirst(sTempString, "popup('", "'")

        Return sTempString
    End Function

    ''' <summary>
    ''' Picks one HREF from the image map on the detail page whose lowercased text contains the
    ''' wanted quality word, and falls back to the last HREF examined if none matches.
    ''' </summary>
    Private Function GetQualityLink(ByVal filepath As String) As String
        Dim aQualityArray() As String = New String() {"adsl"}
        Dim aNotQualityArray() As String = New String() {"isdn"}
        Dim aQuality As Object
        Dim sTempString As Object = ReadTextFile(filepath)
        Dim sNextPossibility As Object
        Dim sQuality As Object
        Dim sBaseUrl As Object
        Dim sLastPage As Object
        Dim sLink As Object

        If sHighQuality = True Then
            aQuality = aQualityArray
        Else
            aQuality = aNotQualityArray
        End If

        ' Restricts the search to the first image map, so HREFs elsewhere on the page are never
        ' candidates.
        sTempString = GetSubString(sTempString, "<MAP", "</MAP>")
        sNextPossibility = GetNextPossibility(sTempString)

        If sNextPossibility = "N/A" Then
            sLink = "N/A"
        Else
            sBaseUrl = "http://tv.tomorrow.de/"
            sLink = ""
            ' Each tested HREF (the first, with its quotes) is removed from the map text so the
            ' next search finds a different one. The loop stops at the first quality match or
            ' when no HREF is left.
            Do
                ' For example, with sHighQuality True and a candidate "/clip/ADSL/play", LCase
                ' gives "/clip/adsl/play", which contains "adsl", so the link becomes the base URL
                ' plus "/clip/ADSL/play".
                For Each sQuality In aQuality
                    If InStr(LCase(sNextPossibility), sQuality) > 0 Then
                        sLink = sBaseUrl & sNextPossibility
                        Exit For
                    End If
                Next

                ' Count 1 with text comparison removes only the first matching HREF, whatever its
                ' case, which advances GetNextPossibility to the next one.
                sTempString = Replace(sTempString, "HREF=""" & sNextPossibility & """", "", 1, 1, CompareMethod.Text)
                sLastPage = sBaseUrl & sNextPossibility
                sNextPossibility = GetNextPossibility(sTempString)

            Loop Until (sLink <> "") Or (sNextPossibility = "N/A")

            ' No candidate matched the quality word, so the last HREF seen is used rather than
            ' reporting no link.
            If sLink = "" Then
                sLink = sLastPage
            End If

        End If

        Return sLink
    End Function

    ''' <summary>
    ''' Returns the first HREF value that starts with "/", with the slash restored: HREF="/a/b.html"
    ''' gives "/a/b.html". Returns "N/A" when there is none.
    ''' </summary>
    Private Function GetNextPossibility(ByVal htmltext As String) As String
        Dim sTemp As String = htmltext

        sTemp = GetSubString(sTemp, "HREF=""/", """")
        If sTemp <> "N/A" Then
            sTemp = "/" & sTemp
        End If

        Return sTemp
    End Function

    ''' <summary>
    ''' Returns the part between "&amp;url=" and ".asx", with ".asx" appended:
    ''' "...&amp;url=x/clip.asx&amp;y=1" gives "x/clip.asx". Returns "N/A" if either marker is
    ''' missing.
    ''' </summary>
    Private Function ExtractTrailerLink(ByVal url As String) As String
        Dim sEnd As Object = ".asx"
        If InStr(url, sEnd) > 0 AndAlso GetSubString(url, "&url=", sEnd) <> "N/A" Then
            Return GetSubString(url, "&url=", sEnd) & sEnd
        Else
            Return "N/A"
        End If
    End Function

    'CLASS IDISPOSIBLE INTERFACE ===================================================================
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The wildcards match every cached page in the temp folder with these suffixes, not only
        ' the titles from this run.
        DeleteFileSpec(sTempFolderPath & "*-mgt1.tmp")
        DeleteFileSpec(sTempFolderPath & "*-mgt2.tmp")
    End Sub

End Class


''' <summary>
''' Adds a poster image value for each unique alias in the media library, preferring a .jpg already
''' in the poster folder over a web lookup.
''' </summary>
Public Class YahooPosters
    Implements IDisposable

    'CLASS VARIABLE DECLARATIONS====================================================================
    Private Const DEBUG_ON As Boolean = False
    Private Const SOURCE_LABEL As String = "[YahooPosters]"
    Private Const TEMP_FILE_EXT1 As String = "-yp1.tmp"
    Private Const TEMP_FILE_EXT2 As String = "-yp2.tmp"

    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    Private sPosterImageTag As String
    Private sTempFolderPath As String
    Private sPosterFolderPath As String



    'CLASS CONSTRUCTOR/DESTRUCTOR METHODS===========================================================
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String)
        Dim iPtr As Object
        Dim aMovieTitles As Object
        Dim sLinkTemp As Object

        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath

        ' Only the poster tag is added; a title with no poster found is left without a value
        ' instead of being marked.
        oMediaLibrary.AddMediaTag(sPosterImageTag)

        oLogFile.AddEntry("[YahooPosters] Searching for posters ...")

        aMovieTitles = oMediaLibrary.GetUniqueMediaAliases()

        For iPtr = 0 To UpBound(aMovieTitles, 1)
            oLogFile.AddEntry("" & vbTab & """" & aMovieTitles(iPtr) & """")

            ' An existing local poster is used without any web request. Found posters are stored
            ' as remote URLs and are not downloaded here.
            If FileExists(sPosterFolderPath & CleanUpFileName(aMovieTitles(iPtr)) & ".jpg") Then
                'if the poster has been previosuly downloaded
                oMediaLibrary.AddMediaValue(aMovieTitles(iPtr), sPosterImageTag, sPosterFolderPath & CleanUpFileName(aMovieTitles(iPtr)) & ".jpg")
            Else
                sLinkTemp = GetPosterPath(aMovieTitles(iPtr))
                If sLinkTemp <> "N/A" Then
                    oMediaLibrary.AddMediaValue(aMovieTitles(iPtr), sPosterImageTag, sLinkTemp)
                End If
            End If
        Next

        oLogFile.AddEntry("[YahooPosters] Completed.")
        oLogFile.AddEntry("")

    End Sub


    'CLASS PRIVATE PROPERTIES/METHODS=================================================================
    Private Function GetPosterPath(ByVal movietitle As String) As String
        ' Runs the title search, follows the first matching title's link and reads the poster URL
        ' from that page, with both pages cached as temp files.
        Dim sFilePath1, sFilePath2, sTempString
        Dim sPoster As String

        sTempString = movietitle
        sFilePath1 = (sTempFolderPath & CleanUpFileName(movietitle) & TEMP_FILE_EXT1)
        sFilePath2 = (sTempFolderPath & CleanUpFileName(movietitle) & TEMP_FILE_EXT2)

        If FileExists(sFilePath1) = False Then
            SaveWebPageToFile(sFilePath1, "http://movies.yahoo.com/mv/search?p=" & CleanUpURL(sTempString), True)
        End If


        sTempString = GetNextLink(sFilePath1, sTempString)


        If sTempString <> "N/A" Then
            If FileExists(sFilePath2) = False Then
                SaveWebPageToFile(sFilePath2, sTempString, True)
            End If

            sPoster = GetPosterLink(sFilePath2)
        Else
            sPoster = "N/A"
        End If


        Return sPoster
    End Function


    Private Function GetNextLink(ByVal filepath As String, ByVal fixedtitle As String) As String
        Dim sTemp As String = ReadTextFile(filepath)
        Dim sTempString As String
        Dim sLinkStart As String

        ' A page containing the no-match message is treated as not found without further parsing.
        If InStr(sTemp, "Sorry, no matches were found") = 0 Then
            sTemp = GetSubString(sTemp, "Top Matching Movie Titles", "<br>")

            sLinkStart = "http://"
            sTemp = GetSubString(sTemp, sLinkStart, """")

            If sTemp <> "N/A" Then
                sTempString = sLinkStart & sTemp
            Else
                sTempString = "N/A"
            End If
        Else
            sTempString = "N/A"
        End If

        Return sTempString
    End Function


    ''' <summary>
    ''' Handles two page layouts: one where the poster follows a "posterleft" class marker, and one
    ''' where the page's first .jpg reference is used.
    ''' </summary>
    Private Function GetPosterLink(ByVal filepath As String) As String
        Dim sTemp As String = ReadTextFile(filepath)
        Dim sStartString, sJPG As Object


        sStartString = "class=""posterleft"
        If InStr(sTemp, sStartString) > 0 Then
            ' The text from the marker up to ".jpg" is cut back to what follows its last quote.
            ' For example, class="posterleft"><img src="p/x.jpg gives "p/x", and ".jpg" is then
            ' added back.
            sTemp = GetSubString(sTemp, sStartString, ".jpg")
            sTemp = GetSubStringLastFirst(sTemp, """", "")
            If sTemp <> "N/A" Then
                sTemp = sTemp & ".jpg"
            End If
        Else
            sJPG = ".jpg"
            sTemp = GetSubString(sTemp, "", sJPG) & sJPG
            sStartString = "http://"
            sTemp = GetSubStringLastFirst(sTemp, sStartString, "")

            If sTemp <> "N/A" Then
                sTemp = sStartString & sTemp
            End If
        End If

        Return sTemp
    End Function

    'CLASS IDISPOSIBLE INTERFACE ===================================================================
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes every cached page with these suffixes in the temp folder, matching the names
        ' built in GetPosterPath.
        DeleteFileSpec(sTempFolderPath & "*-yp1.tmp")
        DeleteFileSpec(sTempFolderPath & "*-yp2.tmp")
    End Sub

End Class

' Finds a trailer for each item in a media library that has none yet, using FilmAffinity's Spanish
' title search and YouTube's video info service. The constructor does the whole scan. For each
' title it calls GetTrailer, which caches the search page in a temp file and uses GetNextLink to
' find the film's videos page, trying several rewritten forms of the title. GetTrailer then passes
' that page to GetTrailerFileName, which builds a YouTube video URL. Depending on the download
' flag, the trailer is saved as a .flv in the trailer folder or stored in the library as a URL,
' and Dispose deletes the temp files by wildcard pattern.
Option Strict Off
Option Explicit On

Public Class FilmAffinityTrailers
    Implements IDisposable

    Const DEBUG_ON As Boolean = False

    Const SOURCE_LABEL As String = "[FilmAffinityTrailers]"
    Const FA_TEMP_NAME As String = "FilmAffinity-"
    Const FA_TEMP_EXT As String = ".tmp"
    ''' <summary>
    ''' Suffix of the per-title cache files that GetTrailer writes and Dispose matches.
    ''' </summary>
    Const TEMP_FILE_EXT As String = "-filmaffinity.tmp"

    ''' <summary>
    ''' Tag that receives "Yes" or "No" for every item the scan processes.
    ''' </summary>
    Const TRAILER_AVAILABLE As String = "Trailer"

    Const NOT_FOUND_TEXT As String = "[Not Found]"

    Dim oMediaLibrary As MediaLibrary
    Dim oLogFile As LogFile

    Dim sTrailerMovieTag As String
    Dim sTempFolderPath As String

    Dim sTrailerFolderPath As String
    ''' <summary>
    ''' Despite its prefix this is a Boolean: True saves .flv files, False stores trailer URLs in
    ''' the library.
    ''' </summary>
    Dim sDownloadFile As Boolean

    ''' <summary>
    ''' Set by GetTrailer so the .flv name is built from the original title even after rewriting.
    ''' </summary>
    Dim sMovieTitle As String

    '===================================================================
    ' Init
    '===================================================================
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, _
                    ByVal TrailerMovieTag As String, ByVal TempFolderPath As String, _
                    ByVal TrailerFolderPath As String, ByVal DownloadFile As Boolean)

        'copy parameters to properties
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        sTrailerMovieTag = TrailerMovieTag
        sTempFolderPath = TempFolderPath

        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadFile

        ' Both tags are registered before any values are added to them in the loop.
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)

        '----------------------------

        oLogFile.AddEntry(SOURCE_LABEL & " Searching for trailers ...")

        Dim idx, vMediaNames, sTrailer

        vMediaNames = oMediaLibrary.GetMediaNames()

        ' Only items whose trailer tag is empty are processed, so items marked "No" on an earlier
        ' run are retried while resolved ones are skipped.
        For idx = 0 To UpBound(vMediaNames, 1)
            'if no trailer url ... get it
            If oMediaLibrary.GetMediaValue(vMediaNames(idx), sTrailerMovieTag) = "" Then
                '----------------------------------------------
                oLogFile.AddEntry(vbTab & """" & vMediaNames(idx) & """")
                '----------------------------------------------

                If sDownloadFile = True Then
                    ' In download mode an existing .flv skips the network, and GetTrailer's return
                    ' value is ignored. Success is judged only by whether the file exists
                    ' afterwards.
                    If FileExists(sTrailerFolderPath & CleanUpFileName(vMediaNames(idx)) & ".flv") = False Then
                        GetTrailer(vMediaNames(idx))
                    End If

                    If FileExists(sTrailerFolderPath & CleanUpFileName(vMediaNames(idx)) & ".flv") = True Then
                        oMediaLibrary.AddMediaValue(vMediaNames(idx), sTrailerMovieTag, sTrailerFolderPath & CleanUpFileName(vMediaNames(idx)) & ".flv")
                        oMediaLibrary.AddMediaValue(vMediaNames(idx), TRAILER_AVAILABLE, "Yes")
                    Else
                        oMediaLibrary.AddMediaValue(vMediaNames(idx), TRAILER_AVAILABLE, "No")
                        oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                    End If
                Else
                    sTrailer = GetTrailer(vMediaNames(idx))
                    If sTrailer <> "N/A" Then
                        ' "N/A" is the failure sentinel shared by all the helpers. A found URL is
                        ' stored with a ".flv|" prefix.
                        oMediaLibrary.AddMediaValue(vMediaNames(idx), sTrailerMovieTag, ".flv|" & sTrailer)
                        oMediaLibrary.AddMediaValue(vMediaNames(idx), TRAILER_AVAILABLE, "Yes")
                    Else
                        oMediaLibrary.AddMediaValue(vMediaNames(idx), TRAILER_AVAILABLE, "No")
                        oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                    End If
                End If
            End If
        Next

        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub

    '===================================================================
    ' GetTrailer
    '===================================================================
    Private Function GetTrailer(ByVal movietitle As String) As String

        Dim sFilePath, nexturl
        Dim sFileContent, sFixedTitle, sTrailerFileName

        sMovieTitle = movietitle

        ' One cache file per cleaned title, so a second call for the same title reads the file
        ' instead of downloading.
        sFilePath = sTempFolderPath & "\" & CleanUpFileName(sMovieTitle) & TEMP_FILE_EXT

        If FileExists(sFilePath) = False Then
            SaveWebPageToFile(sFilePath, "http://www.filmaffinity.com/es/search.php?stype=title&stext=" & CleanUpURL(sMovieTitle, True), False)
        End If
        sFileContent = ReadTextFile(sFilePath)
        ' A match at index 0 counts as absent. Without the results-list heading the page is
        ' handled as a single film page in the Else branch.
        If sFileContent.ToString.IndexOf(">Resultados por título</span>") > 0 Then

            sFixedTitle = sMovieTitle
            ' Each fallback below rewrites the already-rewritten title. For example, "Star Wars:
            ' Episode III - Revenge of the Sith (2005)" loses " (2005)" and then becomes "Star
            ' Wars, Episode 3: Revenge of the Sith".
            nexturl = GetNextLink(sFilePath, sFixedTitle)

            If nexturl = "N/A" Then
                If InStr(sFixedTitle, " 3D") > 0 Then
                    sFixedTitle = Replace(sFixedTitle, " 3D", " 3-D") 'Avatar 3D -> Avatar 3-D
                End If
                nexturl = GetNextLink(sFilePath, sFixedTitle)
            End If

            If nexturl = "N/A" Then
                If GetSubStringLastFirst(sFixedTitle, " (", ")") <> "N/A" Then
                    sFixedTitle = GetSubStringFirstLast(sFixedTitle, "", " (")
                End If
                nexturl = GetNextLink(sFilePath, sFixedTitle)
            End If

            If nexturl = "N/A" Then
                If InStr(sFixedTitle, ": Episode ") > 0 Then
                    sFixedTitle = Replace(sFixedTitle, ": Episode ", " Episode ")
                End If
                If InStr(sFixedTitle, " Episode ") > 0 Then
                    sFixedTitle = Replace(sFixedTitle, " Episode ", ", Episode ")
                End If
                If InStr(sFixedTitle, " III ") > 0 Then
                    sFixedTitle = Replace(sFixedTitle, " III ", " 3 ")
                End If
                If InStr(sFixedTitle, " : ") > 0 Then
                    sFixedTitle = Replace(sFixedTitle, " : ", ": ")
                End If
                If InStr(sFixedTitle, " - ") > 0 Then
                    sFixedTitle = Replace(sFixedTitle, " - ", ": ")
                End If
                nexturl = GetNextLink(sFilePath, sFixedTitle)
            End If

            If nexturl = "N/A" Then
                If InStr(sFixedTitle, "'s ") > 0 Then
                    ' Moves the possessive to the end, so "Schindler's List" is tried as "List,
                    ' Schindler's".
                    sFixedTitle = GetSubString(sFixedTitle, "'s ", "") & ", " & GetSubString(sFixedTitle, "", "'s ") & "'s"
                End If
                nexturl = GetNextLink(sFilePath, sFixedTitle)
            End If

        Else
            ' A page without a results list is searched directly for the movie_id of its videos
            ' link.
            sFileContent = GetSubString(sFileContent, "/es/evideos.php?movie_id=", """>")
            If sFileContent <> "N/A" Then
                nexturl = "http://www.filmaffinity.com/es/evideos.php?movie_id=" & sFileContent
            Else
                nexturl = "N/A"
            End If
        End If

        If nexturl = "N/A" Then
            GetTrailer = "N/A"
            Exit Function
        End If

        ' Overwrites the cache file with the videos page. A later call for the same title
        ' therefore finds no results heading and takes the movie_id branch.
        SaveWebPageToFile(sFilePath, nexturl, True)

        sTrailerFileName = GetTrailerFileName(sFilePath)
        If sTrailerFileName = "N/A" Then
            GetTrailer = "N/A"
            Exit Function
        End If

        '--------------------------------------------------------------------------------
        If sDownloadFile = True Then
            SaveWebBinaryToFile(sTrailerFolderPath & CleanUpFileName(sMovieTitle) & ".flv", sTrailerFileName)
            ' Returns "N/A" even when the download succeeds, because the constructor checks for
            ' the file instead.
            GetTrailer = "N/A"
        Else
            GetTrailer = sTrailerFileName
        End If
        '---------------------------------------------------------------------------------

    End Function

    '===================================================================
    ' GetNextLink
    '===================================================================
    Private Function GetNextLink(ByVal filepath As String, ByVal fixedtitle As String) As String

        Dim sFileContent
        Dim sURL
        sFileContent = ReadTextFile(filepath)

        ' Lowercasing both the page and the title makes the match case-insensitive.
        sFileContent = LCase(sFileContent)

        ' Takes the text before the link whose label is exactly the title, or else before a label
        ' that continues with " (", such as a year suffix.
        sURL = GetSubString(sFileContent, "", ".html"">" & LCase(fixedtitle) & "</a")
        If sURL = "N/A" Then
            sURL = GetSubString(sFileContent, "", ".html"">" & LCase(fixedtitle) & " (")
        End If
        ' Trims the preceding text to what follows its last quote and then its last "/film",
        ' leaving the id that is appended to the videos URL.
        sURL = GetSubStringLastFirst(sURL, """", "")
        sURL = GetSubStringLastFirst(sURL, "/film", "")

        If sURL <> "N/A" Then
            sURL = "http://www.filmaffinity.com/es/evideos.php?movie_id=" & sURL
        End If

        GetNextLink = sURL

    End Function

    '===================================================================
    ' GetTrailerFileName
    '===================================================================
    Private Function GetTrailerFileName(ByVal filepath As String) As String

        Dim sFileContent
        Dim sTrailerId As String, sTrailerToken As String, sYoutubeVideoInfo As String

        sFileContent = ReadTextFile(filepath)

        ' Tries the Spanish trailer block first, then any "Tráiler" block, then "Trailer".
        GetTrailerFileName = GetSubString(sFileContent, "<b>Tr&aacute;iler (ESPA&Ntilde;OL)</b>", "</embed></object></div>")
        If GetTrailerFileName = "N/A" Then
            GetTrailerFileName = GetSubString(sFileContent, "<b>Tr&aacute;iler", "</embed></object></div>")
        End If
        If GetTrailerFileName = "N/A" Then
            GetTrailerFileName = GetSubString(sFileContent, "<b>Trailer", "</embed></object></div>")
        End If

        If GetTrailerFileName <> "N/A" Then
            sTrailerId = GetSubString(GetTrailerFileName, "http://www.youtube.com/v/", "&amp;")

            ' Reset so that every failure below returns "N/A".
            GetTrailerFileName = "N/A"

            sYoutubeVideoInfo = SaveWebPageToStringUTF8("http://www.youtube.com/get_video_info?&video_id=" & sTrailerId, False)
            ' A token is only taken from a reply that begins with "status=ok".
            If sYoutubeVideoInfo.StartsWith("status=ok") Then
                sTrailerToken = GetSubString(sYoutubeVideoInfo, "&token=", "&")
                If sTrailerToken <> "N/A" Then
                    GetTrailerFileName = "http://www.youtube.com/get_video?video_id=" & sTrailerId & "&t=" & sTrailerToken
                End If
            End If
        End If

    End Function

    '===================================================================
    ' Dispose
    '===================================================================
    Public Sub Dispose() Implements System.IDisposable.Dispose

        ' Deletes the cache files by wildcard: one pattern for the "FilmAffinity-" prefix and one
        ' for the per-title suffix.
        DeleteFileSpec(sTempFolderPath & FA_TEMP_NAME & "*" & FA_TEMP_EXT)

        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)

    End Sub

End Class

Option Explicit On

''' <summary>
''' The constructor does all the work. For each library entry it looks for an HD trailer and stores
''' the file path or link under the trailer tag, with "Yes" or "No" under "Trailer".
''' </summary>
Public Class CSTrailers
    Implements IDisposable

    '* CONSTANTS ************************************************************************
    Private Const DEBUG_ON As Boolean = False

    Private Const SOURCE_LABEL As String = "[CSTrailers]"
    Private Const CS_TEMP_NAME As String = "CS-"
    Private Const CS_TEMP_EXT As String = ".tmp"
    Private Const TEMP_FILE_EXT As String = "-cs.tmp"

    Private Const TRAILER_AVAILABLE As String = "Trailer"

    Private Const NOT_FOUND_TEXT As String = "[Not Found]"

    Public Const DATE_FILE_FORMAT As String = "dd-MM-yyy"

	Private Const QUALITY_HD480 As String = "HD480"
	Private Const QUALITY_HD720 As String = "HD720"
	Private Const QUALITY_HD1080 As String = "HD1080"

    '* VARIABLES ************************************************************************
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    Private sTempFolderPath As String

    Private sTrailerQuality As String

    Private sTrailerMovieTag As String

    Private sTrailerFolderPath As String
    Private sDownloadFile As Boolean

    Dim sMovieTitle As String

    ''' <summary>
    ''' With an empty TrailerMovieTag nothing is recorded for found trailers, but entries that are
    ''' not found still get "No".
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal TempFolderPath As String, ByVal TrailerQuality As String, ByVal TrailerMovieTag As String, ByVal TrailerFolderPath As String, ByVal DownloadFile As Boolean)
        ' Copy data locally
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sTempFolderPath = TempFolderPath
        sTrailerQuality = TrailerQuality
        sTrailerMovieTag = TrailerMovieTag
        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadFile

        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)

        oLogFile.AddEntry(SOURCE_LABEL & " Searching for HD trailers ...")

        Dim sMovieName As String
        Dim sWebHTMLString As String

        Dim sMoviePageURL As String

        Dim sTrailerPageURL As String
        Dim vntTrailerLink As Object

        Dim sTempFile As String

        Dim vntMovieList As String() = oMediaLibrary.GetMediaNames()

        ' Process each movie in the library
        For i As Integer = 0 To UpBound(vntMovieList, 1)
            sMovieName = vntMovieList(i)
            oLogFile.AddEntry(vbTab & """" & sMovieName & """")

            ' Save file to disk, or read from downloaded file so we don't download it again if already done before
            sTempFile = sTempFolderPath & CS_TEMP_NAME & CleanUpFileName(sMovieName) & CS_TEMP_EXT
            If Not FileExists(sTempFile) Then
                sMoviePageURL = "http://www.comingsoon.it/trailer.asp?Tipo=7&Video=&TrovaVideo=Trova&x=0&y=0&direz=ASC&sorting=tTitoloIta&Film=" & CleanUpURL(sMovieName, True)
                SaveWebPageToFile(sTempFile, sMoviePageURL, True)
            End If

            ' open page
            sWebHTMLString = ReadTextFile(sTempFile)
            sWebHTMLString = GetSubString(sWebHTMLString, "<!--DATA-->", "<td align=""center"">trovati")

            'find film
            sTrailerPageURL = FindMovie(sWebHTMLString, sMovieName)
            If sTrailerPageURL <> "N/A" Then
                'get trailer link
                vntTrailerLink = GetTrailerFileName(sTrailerPageURL)

                'Enter details in media library
                If vntTrailerLink <> "N/A" Then
                    If sTrailerMovieTag <> "" Then
                        ' Get trailer file if it has not already been downloaded
                        If sDownloadFile = True Then
                            ' The extension is the link's last four characters. Example: a link
                            ' ending "_720P.mov" gives ".mov".
                            Dim sNewTrailerName As String = sTrailerFolderPath & CleanUpFileName(sMovieName) & vntTrailerLink.Substring(vntTrailerLink.Length - 4)
                            ' A trailer file that already exists is not downloaded again.
                            If Not FileExists(sNewTrailerName) Then
                                SaveWebBinaryToFile(sNewTrailerName, vntTrailerLink)
                            End If
                            If FileExists(sNewTrailerName) Then
                                oMediaLibrary.AddMediaValue(sMovieName, sTrailerMovieTag, sNewTrailerName)
                                oMediaLibrary.AddMediaValue(sMovieName, TRAILER_AVAILABLE, "Yes")
                            Else
                                oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                                ' "No" is written only when the tag is empty, so a trailer stored
                                ' earlier keeps its status.
                                If oMediaLibrary.GetMediaValue(vntMovieList(i), sTrailerMovieTag).Trim = "" Then
                                    oMediaLibrary.AddMediaValue(sMovieName, TRAILER_AVAILABLE, "No")
                                End If
                            End If
                        Else
                            'Get link only, don't download
                            oMediaLibrary.AddMediaValue(sMovieName, sTrailerMovieTag, vntTrailerLink)
                            oMediaLibrary.AddMediaValue(sMovieName, TRAILER_AVAILABLE, "Yes")
                        End If
                    End If
                End If
            Else
                oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                If oMediaLibrary.GetMediaValue(sMovieName, sTrailerMovieTag).Trim = "" Then
                    oMediaLibrary.AddMediaValue(sMovieName, TRAILER_AVAILABLE, "No")
                End If
            End If
        Next i

        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Walks each BoxVideo block. Only blocks with a link and a description containing "trailer in
    ''' hd" are compared. The href of the first matching block is returned, otherwise "N/A".
    ''' Matching tries, in order: an exact match ignoring case, then a trailing number 1 to 10 in
    ''' either title turned into a roman numeral, then ":", "-" and "." read as spaces.
    ''' </summary>
    Private Function FindMovie(ByVal movielist As String, ByVal movietitle As String) As String
        sMovieTitle = movietitle

        'search for movie in listmovie and return link to movie info
        Dim sTemp As String
        Dim sMovieString As String = "<div id=""BoxVideo"">"
        Dim sNewMovieName As String
        Dim sCurrentMovieName As String

        movielist = GetSubString(movielist, sMovieString, "")

        While movielist <> "N/A"
            ' A block runs up to the next "<div id".
            sTemp = GetSubString(movielist, "", "<div id")

            'if right movie, check name and return link
            Dim sLink As String = GetSubString(sTemp, "href=""", """")

            If sLink <> "" Then

                Dim sDescription As String = GetSubString(sTemp, "<br />", "</div").Trim
                If InStr(sDescription.ToLower, "trailer in hd") > 0 Then

                    Dim sTitleOriginal As String = GetSubString(sTemp, "occhiellobox"">", "</span").Trim

                    Dim bMovieFound As Boolean = False

                    'If title = english title then don't bother with roman numerals switcheroo
                    If sTitleOriginal.ToLower = movietitle.ToLower Then
                        bMovieFound = True
                    End If

                    sNewMovieName = sTitleOriginal.ToLower
                    sCurrentMovieName = sMovieTitle.ToLower

                    If Not bMovieFound Then

                        'Comingsoon doesn't use numbers for the final part of the number - odd
                        Dim sNumberParts As String() = {"i", "ii", "iii", "iv", "v", "vi", "vii", "viii", "ix", "x"}

                        If sNewMovieName.LastIndexOf(" ") > 0 Then
                            Dim iSpacePos As Integer = sNewMovieName.LastIndexOf(" ")
                            Dim sNumberPart As String = sNewMovieName.Substring(iSpacePos + 1, sNewMovieName.Length - (iSpacePos + 1))

                            ' Example: "rocky 3" becomes "rocky iii". Numbers outside 1 to 10
                            ' stay as digits. The library title is converted the same way below.
                            If IsNumeric(sNumberPart) AndAlso CType(sNumberPart, Integer) >= 1 AndAlso CType(sNumberPart, Integer) <= 10 Then
                                sNewMovieName = sNewMovieName.Substring(0, iSpacePos) & " " & sNumberParts(CType(sNumberPart, Integer) - 1)
                            End If
                        End If
                        If sCurrentMovieName.LastIndexOf(" ") > 0 Then
                            Dim iCurrentSpacePos As Integer = sCurrentMovieName.LastIndexOf(" ")
                            Dim sCurrentNumberPart As String = sCurrentMovieName.Substring(iCurrentSpacePos + 1)
                            If IsNumeric(sCurrentNumberPart) AndAlso CType(sCurrentNumberPart, Integer) >= 1 AndAlso CType(sCurrentNumberPart, Integer) <= 10 Then
                                sCurrentMovieName = sCurrentMovieName.Substring(0, iCurrentSpacePos) & " " & sNumberParts(CType(sCurrentNumberPart, Integer) - 1)
                            End If
                        End If

                        If sCurrentMovieName.Trim = sNewMovieName.Trim Then
                            bMovieFound = True
                        End If
                    End If

                    'remove ":" and "-" from search
                    If Not bMovieFound Then
                        sNewMovieName = Replace(sNewMovieName, ":", " ")
                        sNewMovieName = Replace(sNewMovieName, "-", " ")
                        sNewMovieName = Replace(sNewMovieName, ".", " ")

                        'dont leave double spaces
                        sNewMovieName = Replace(sNewMovieName, "  ", " ").Replace("  ", " ").Trim
                    End If
                    ' The library title is normalised the same way, so punctuation differences
                    ' alone do not block a match.
                    If Not bMovieFound Then
                        sCurrentMovieName = Replace(sCurrentMovieName, ":", " ")
                        sCurrentMovieName = Replace(sCurrentMovieName, "-", " ")
                        sCurrentMovieName = Replace(sCurrentMovieName, ".", " ")
                        'dont leave double spaces
                        sCurrentMovieName = Replace(sCurrentMovieName, "  ", " ").Replace("  ", " ").Trim

                        'check
                        If sCurrentMovieName = sNewMovieName Then
                            bMovieFound = True
                        End If
                    End If

                    If bMovieFound Then
                        Return sLink
                    End If

                End If

            End If

            movielist = GetSubString(movielist, sMovieString, "")
        End While

        Return "N/A"
    End Function

    ''' <summary>
    ''' Returns the trailer URL for the set quality, or for the nearest lower quality the page
    ''' offers, with ".qtl" changed to ".mov". Returns "N/A" when nothing is found.
    ''' </summary>
    Private Function GetTrailerFileName(ByVal trailerlink As String) As String
        ' Finds file that should match for the required quality
        Dim lngQualityIndex As Integer
        Dim vntQualityText As Object
        Dim vntQualityList As Object() = {"480P.qtl", "720P.qtl", "1080P.qtl"}

        ' An unrecognised quality leaves the index at 0, which is 480P.
        Select Case (sTrailerQuality)
            Case QUALITY_HD480
                lngQualityIndex = 0
            Case QUALITY_HD720
                lngQualityIndex = 1
            Case QUALITY_HD1080
                lngQualityIndex = 2
        End Select

        Dim sWebHTMLFile As String = SaveWebPageToStringUTF8("http://www.comingsoon.it" & trailerlink, True)

        'Check if this file exists, drop down to lower quality if not
        Dim vntQualityIndex As Object = lngQualityIndex
        vntQualityText = vntQualityList(CInt(vntQualityIndex))
        ' Example: with HD1080 set and only "720P.qtl" on the page, the index steps from 2 to 1
        ' and stops.
        While (InStr(sWebHTMLFile, vntQualityText) = 0) And (vntQualityIndex > 0)
            vntQualityIndex -= 1
            vntQualityText = vntQualityList(CInt(vntQualityIndex))
        End While

        ' When no listed quality appears, any ".qtl" link is accepted.
        If InStr(sWebHTMLFile, vntQualityText) = 0 Then vntQualityText = ".qtl"

        sWebHTMLFile = GetSubStringFirstLast(sWebHTMLFile, "", vntQualityText)

        If sWebHTMLFile <> "N/A" Then
            ' The quality marker is added back so the result ends in the file's suffix.
            sWebHTMLFile = sWebHTMLFile & vntQualityText

            vntQualityText = "http://"
            'remove first part of url
            sWebHTMLFile = GetSubStringLastFirst(sWebHTMLFile, vntQualityText, "")
            If sWebHTMLFile <> "N/A" Then
                sWebHTMLFile = Replace(sWebHTMLFile, "//", "/")
                sWebHTMLFile = vntQualityText & sWebHTMLFile
            End If
        End If

        'We should have welformted results by now, but check just in case
        If sWebHTMLFile.EndsWith(".qtl") Then
            sWebHTMLFile = System.IO.Path.ChangeExtension(sWebHTMLFile, ".mov")
        End If

        Return sWebHTMLFile
    End Function

    ''' <summary>
    ''' Removes the cached search pages and any other "-cs.tmp" files in the temp folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
		DeleteFileSpec(sTempFolderPath & "CS-*.tmp")
		DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)
	End Sub
End Class

''' <summary>
''' Finds Apple trailers for each library title that has no trailer yet, and records either a local
''' .mov path or a remote trailer address, together with a Yes/No availability tag. All of the work
''' runs in the constructor. For each unique alias it calls GetTrailer, which queries the Apple
''' trailer search, follows the result through one or two trailer pages and picks a page by the
''' preferred quality. It then pulls out the .mov address with the GetTrailerFileName parsers. Every
''' fetched page is first saved to one of three temp files named after the cleaned title, and the
''' parsers read back from those files, so each save must come before its parse. The parsers signal
''' no result with the text "N/A", and Dispose deletes the temp files.
''' </summary>
Public Class AppleTrailers_old
    Implements IDisposable

#Region " Load Trailers "

#Region " Initialize "

    Private Const DEBUG_ON As Boolean = False

    Private Const SOURCE_LABEL As String = "[AppleTrailers]"

    ''' <summary>
    ''' Suffixes for the per-title temp files: the first holds the search results page, the second
    ''' each trailer page in turn, and the third a small .mov file that is searched for the real
    ''' trailer name. Dispose deletes by these suffixes.
    ''' </summary>
    Private Const TEMP_FILE_EXT1 As String = "-apple1.tmp"
    Private Const TEMP_FILE_EXT2 As String = "-apple2.tmp"
    Private Const TEMP_FILE_EXT3 As String = "-apple3.tmp"

    ''' <summary>
    ''' Tag that receives "Yes" or "No" for each title that had no trailer value when the scan ran.
    ''' </summary>
    Private Const TRAILER_AVAILABLE As String = "Trailer"

    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    ''' <summary>
    ''' The value of this tag holds the trailer's local path or remote address; an empty value marks
    ''' a title that still has to be searched.
    ''' </summary>
    Private sTrailerMovieTag As String
    Private sTempFolderPath As String
    Private sTrailerFolderPath As String
    ''' <summary>
    ''' When True, trailers are saved as the cleaned title plus ".mov" in the trailer folder; when
    ''' False, only the remote address is stored.
    ''' </summary>
    Private sDownloadFile As Boolean
    ''' <summary>
    ''' Chooses which keyword list GetNextLink2 prefers when a trailer page lists several sizes.
    ''' </summary>
    Private sHighQuality As Boolean

    ''' <summary>
    ''' Title being processed; GetTrailer sets it first and uses it for the temp and output file
    ''' names.
    ''' </summary>
    Private sMovieTitle As String

#End Region

    ' *** Class constructor ***

    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal TrailerMovieTag As String, ByVal TempFolderPath As String, ByVal TrailerFolderPath As String, ByVal DownloadFile As Boolean, ByVal HighQuality As Boolean)

        ' Constructing the object runs the whole scan. The folder paths are joined straight to
        ' file names, so they need their trailing separator.
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        sTrailerMovieTag = TrailerMovieTag
        sTempFolderPath = TempFolderPath
        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadFile
        sHighQuality = HighQuality

        ' *** Add media tags ***

        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)

        oLogFile.AddEntry(SOURCE_LABEL & " Searching for trailers ...")
        Dim i As Object
        ' Aliases that already have a trailer value are skipped, so a later run only searches the
        ' titles still missing one.
        Dim oAliases As Object = oMediaLibrary.GetUniqueMediaAliases
        Dim sTrailerPath As String
        For i = 0 To Common.UpBound(oAliases, 1)

            ' *** Search for trailer ***

            If oMediaLibrary.GetMediaValue(oAliases(i), sTrailerMovieTag) = "" Then

                oLogFile.AddEntry(vbTab & """" & oAliases(i) & """")

                If sDownloadFile Then

                    ' *** Download trailer ***

                    If Not Common.FileExists(sTrailerFolderPath & Common.CleanUpFileName(oAliases(i)) & ".mov") Then
                        ' An existing .mov for the title is kept and not fetched again. The return
                        ' value is ignored here because success is judged by whether the file now
                        ' exists.
                        GetTrailer(oAliases(i))
                    End If

                    If Common.FileExists(sTrailerFolderPath & Common.CleanUpFileName(oAliases(i)) & ".mov") Then

                        oMediaLibrary.AddMediaValue(oAliases(i), sTrailerMovieTag, sTrailerFolderPath & Common.CleanUpFileName(oAliases(i)) & ".mov")

                        oMediaLibrary.AddMediaValue(oAliases(i), TRAILER_AVAILABLE, "Yes")

                    Else

                        oMediaLibrary.AddMediaValue(oAliases(i), TRAILER_AVAILABLE, "No")

                    End If

                Else

                    ' *** Do not download trailer ***

                    sTrailerPath = GetTrailer(oAliases(i))
                    ' In this mode GetTrailer returns the remote .mov address, or an empty string
                    ' when no trailer page was found.
                    If sTrailerPath <> "" Then

                        oMediaLibrary.AddMediaValue(oAliases(i), sTrailerMovieTag, sTrailerPath)

                        oMediaLibrary.AddMediaValue(oAliases(i), TRAILER_AVAILABLE, "Yes")

                    Else

                        oMediaLibrary.AddMediaValue(oAliases(i), TRAILER_AVAILABLE, "No")

                    End If

                End If

            End If

        Next
        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")

    End Sub

#Region " GetTrailer "

    ''' <summary>
    ''' Returns the remote .mov address when not downloading. Returns an empty string after a
    ''' download, or when the search finds no trailer page.
    ''' </summary>
    Private Function GetTrailer(ByVal movietitle As String) As String

        sMovieTitle = movietitle

        Dim sTempFile1 As String = sTempFolderPath & Common.CleanUpFileName(sMovieTitle) & TEMP_FILE_EXT1
        Dim sTempFile2 As String = sTempFolderPath & Common.CleanUpFileName(sMovieTitle) & TEMP_FILE_EXT2
        Dim sTempFile3 As String = sTempFolderPath & Common.CleanUpFileName(sMovieTitle) & TEMP_FILE_EXT3
        Dim sSearchTerm As String
        Dim sNextLink As String

        ' A search page already in the first temp file is parsed as it stands, so a title is
        ' searched only once until Dispose clears the temp folder.
        If Not Common.FileExists(sTempFile1) Then

            Dim sSearchURL As String = "http://eg-searchcgi.apple.com/cgi-bin/sp/nph-searchpre11.pl?oe=utf-8&access=p&site=us_trailers_only&lr=en&filter=0&q="
            Common.SaveWebPageToFile_XML2(sTempFile1, sSearchURL & Common.CleanUpURL(sMovieTitle), True)

            sNextLink = GetNextLink1(sTempFile1)

            ' Each retry starts again from the full title and applies one rewrite. For example,
            ' "Heat (1995)" matches the year pattern, loses its last 7 characters " (1995)" and is
            ' searched as "Heat".
            If sNextLink = "N/A" Then
                sSearchTerm = sMovieTitle
                Dim rRegEx As New System.Text.RegularExpressions.Regex("[ ][(][0-9]{4}[)]$")
                If rRegEx.IsMatch(sSearchTerm) Then sSearchTerm = Mid(sSearchTerm, 1, Len(sSearchTerm) - 7)
                rRegEx = Nothing
                Common.SaveWebPageToFile_XML2(sTempFile1, sSearchURL & Common.CleanUpURL(sSearchTerm), True)
                sNextLink = GetNextLink1(sTempFile1)
            End If

            ' Retry with " 3D" spelled " 3-D". When the title has no " 3D", the same search is
            ' simply repeated.
            If sNextLink = "N/A" Then
                sSearchTerm = sMovieTitle : Dim sReplaceWith As String = " 3-D"
                If InStr(sSearchTerm, " 3D") > 0 Then sSearchTerm = Replace(sSearchTerm, " 3D", sReplaceWith)
                Common.SaveWebPageToFile_XML2(sTempFile1, sSearchURL & Common.CleanUpURL(sSearchTerm), True)
                sNextLink = GetNextLink1(sTempFile1)
            End If

            ' Retry with only the part before ": ", so "Alpha: The Return" is searched as "Alpha".
            If sNextLink = "N/A" Then
                sSearchTerm = sMovieTitle : Dim sRemoveStartingAt As String = ": "
                If InStr(sSearchTerm, sRemoveStartingAt) > 0 Then sSearchTerm = Common.GetSubString(sSearchTerm, "", sRemoveStartingAt)
                Common.SaveWebPageToFile_XML2(sTempFile1, sSearchURL & Common.CleanUpURL(sSearchTerm), True)
                sNextLink = GetNextLink1(sTempFile1)
            End If

            ' Retry without a trailing parenthesised part, cutting at " (" when
            ' GetSubStringLastFirst finds one.
            If sNextLink = "N/A" Then
                sSearchTerm = sMovieTitle
                If Common.GetSubStringLastFirst(sSearchTerm, " (", ")") <> "N/A" Then sSearchTerm = Common.GetSubStringFirstLast(sSearchTerm, "", " (")
                Common.SaveWebPageToFile_XML2(sTempFile1, sSearchURL & Common.CleanUpURL(sSearchTerm), True)
                sNextLink = GetNextLink1(sTempFile1)
            End If

            ' Retry with only the text after "'s ", so "Someone's Big Day" is searched as "Big
            ' Day".
            If sNextLink = "N/A" Then
                sSearchTerm = sMovieTitle : Dim sCutoff As String = "'s "
                If InStr(sSearchTerm, sCutoff) > 0 Then sSearchTerm = Common.GetSubString(sSearchTerm, sCutoff, "")
                Common.SaveWebPageToFile_XML2(sTempFile1, sSearchURL & Common.CleanUpURL(sSearchTerm), True)
                sNextLink = GetNextLink1(sTempFile1)
            End If

        Else

            sNextLink = GetNextLink1(sTempFile1)

        End If

        ' The trailer page found by the search goes into the second temp file. Each later page
        ' overwrites it, so the final parse reads whichever page was fetched last.
        If sNextLink <> "N/A" Then

            Common.SaveWebPageToFile_XML2(sTempFile2, sNextLink, True)

            Dim sLink As String = GetNextLink2(sTempFile2)
            ' GetNextLink2 yields a link relative to the current page, so the page's directory
            ' must be worked out before the link can be fetched.
            If sLink <> "N/A" Then

                Dim sFileExt As String = ".html"

                ' For a link ending in ".html", the reversed text starts with "lmth.". Cutting at
                ' its first "/" drops the file name, so ".../trailers/x/y/index.html" becomes
                ' ".../trailers/x/y/". Links ending otherwise are kept as directories.
                sNextLink = StrReverse(sNextLink)

                If Not InStr(sNextLink, StrReverse(sFileExt)) <> 1 Then
                    sNextLink = "/" & Common.GetSubString(sNextLink, "/", "")
                End If

                sNextLink = StrReverse(sNextLink)

                Common.SaveWebPageToFile_XML2(sTempFile2, sNextLink & sLink, True)

                ' If the chosen link is itself an index page, the directory step is repeated on
                ' the combined address and one more quality choice is made from that page.
                If InStr(sLink, "index.htm") > 0 Then

                    sNextLink = sNextLink & sLink

                    sFileExt = ".html"

                    sNextLink = StrReverse(sNextLink)

                    If Not InStr(sNextLink, StrReverse(sFileExt)) <> 1 Then
                        sNextLink = "/" & Common.GetSubString(sNextLink, "/", "")
                    End If

                    sNextLink = StrReverse(sNextLink)

                    sLink = GetNextLink2(sTempFile2)
                    If sLink <> "N/A" Then

                        Common.SaveWebPageToFile_XML2(sTempFile2, sNextLink & sLink, True)

                    End If

                End If

            Else

                ' No relative .html link was found, so the movie-links block of the page supplies
                ' a site path instead.
                sNextLink = GetNextLink3(sTempFile2)

                If sNextLink <> "N/A" Then

                    Common.SaveWebPageToFile_XML2(sTempFile2, sNextLink, True)

                End If

            End If

        Else

            Return ""

        End If

        ' Whatever page was saved last in the second temp file is searched for the .mov address.
        Dim sFileName As String = GetTrailerFileName1(sTempFile2)

        If sFileName <> "N/A" Then

            Dim sOutputFile As String = Common.CleanUpFileName(sMovieTitle) & ".mov"

            ' Only a remote file reported larger than 5000 bytes is taken as the trailer. A
            ' smaller one is downloaded to the third temp file and searched for an embedded .mov
            ' name.
            If Common.HttpFileSize(sFileName) > 5000 Then

                If sDownloadFile Then

                    Common.SaveWebBinaryToFile(sTrailerFolderPath & sOutputFile, sFileName)
                    ' In download mode an empty string is returned; the constructor checks for the
                    ' saved file instead.
                    Return ""

                Else

                    Return sFileName

                End If

            Else

                ' A third temp file left from an earlier run is reused rather than fetched again.
                If Not Common.FileExists(sTempFile3) Then
                    Common.SaveWebBinaryToFile(sTempFile3, sFileName)
                End If

                sFileName = GetTrailerFileName2(sTempFile3, sFileName)

                If sFileName <> "N/A" Then

                    If Common.HttpFileSize(sFileName) > 5000 Then

                        If sDownloadFile Then

                            Common.SaveWebBinaryToFile(sTrailerFolderPath & sOutputFile, sFileName)
                            Return ""

                        Else

                            Return sFileName

                        End If

                    Else

                        ' The name found also led to a small file, so that file is fetched over
                        ' the old third temp file and searched once more. The result of this round
                        ' is used without a size check.
                        Common.DeleteFileSpec(sTempFile3)

                        Common.SaveWebBinaryToFile(sTempFile3, sFileName)

                        sFileName = GetTrailerFileName2(sTempFile3, sFileName)
                        If sFileName <> "N/A" Then

                            If sDownloadFile Then

                                Common.SaveWebBinaryToFile(sTrailerFolderPath & sOutputFile, sFileName)
                                Return ""

                            Else

                                Return sFileName

                            End If

                        End If

                    End If

                End If

            End If

        End If

    End Function

#Region " GetNextLink1 "

    ''' <summary>
    ''' Returns "N/A" when the page shows the no-match banner. Otherwise returns the first Apple
    ''' trailers address found between the RES and SNIP markers, cut at the closing quote and
    ''' bracket.
    ''' </summary>
    Private Function GetNextLink1(ByVal filepath As String) As String

        Dim sWebPageText As String

        sWebPageText = Common.ReadTextFile(filepath)
        sWebPageText = Replace(sWebPageText, vbCr, "")
        sWebPageText = Replace(sWebPageText, vbLf, "")

        If InStr(sWebPageText, "<b>No Match Found</b>") = 0 Then

            sWebPageText = Common.GetSubString(sWebPageText, "<!--RES-->", "<!--SNIP-->")

            Dim sBaseURL As String = "http://www.apple.com/trailers/"

            sWebPageText = Common.GetSubString(sWebPageText, sBaseURL, """>")

            If sWebPageText <> "N/A" Then sWebPageText = sBaseURL & sWebPageText

            Dim sCheck As String = "hd/"

            ' A trailing "hd/" is dropped, so ".../trailers/studio/film/hd/" becomes
            ' ".../trailers/studio/film/". An "N/A" result is left unchanged because it does not
            ' end in "hd/".
            If Right(sWebPageText, 3) = sCheck Then
                sWebPageText = Left(sWebPageText, Len(sWebPageText) - Len(sCheck))
            End If

        Else

            sWebPageText = "N/A"

        End If

        Return sWebPageText

    End Function

#End Region

    ''' <summary>
    ''' Picks one relative .html or .htm link from a saved trailer page. It returns the first link
    ''' whose lowercase text contains a keyword for the chosen quality, otherwise the first link
    ''' found, or "N/A" when there is none.
    ''' </summary>
    Private Function GetNextLink2(ByVal filepath As String) As String

        ' Keywords match as substrings of the lowercased link, so "lg" matches any link containing
        ' those letters.
        Dim sHighRes() As String = {"large", "lrg", "lg", "big", "high", "480"}
        Dim sLowRes() As String = {"small", "low", "240"}

        Dim sSortedRes() As String
        If sHighQuality Then
            sSortedRes = sHighRes
        Else
            sSortedRes = sLowRes
        End If

        Dim sWebPageText As String = Common.ReadTextFile(filepath)
        sWebPageText = Replace(sWebPageText, vbCr, "")
        sWebPageText = Replace(sWebPageText, vbLf, "")

        Dim sEndOfMovies As String = "<!-- END SITEWISE -->"
        ' When the site header marker exists, only the text after it is searched, so header links
        ' never become candidates.
        If InStr(sWebPageText, sEndOfMovies) > 0 Then
            sWebPageText = Common.GetSubString(sWebPageText, sEndOfMovies, "")
        End If

        ' Navigation pages are removed from the text so that GetNextPossibility cannot return
        ' them. Only the quoted form of "index.html" is removed.
        sWebPageText = Replace(sWebPageText, """index.html""", "")
        sWebPageText = Replace(sWebPageText, "sitemap.html", "")
        sWebPageText = Replace(sWebPageText, "searchtips.html", "")
        sWebPageText = Replace(sWebPageText, "site.html", "")

        Dim sNext As String = GetNextPossibility(sWebPageText)

        Dim sFirstLink As String
        Dim sFinalLink As String

        If sNext = "N/A" Then

            Return "N/A"

        Else

            sFirstLink = sNext

            sFinalLink = ""

            Do

                ' Every keyword is tested against one link before the next link is tried. Page
                ' order therefore decides between links, and keyword order only matters within a
                ' single link.
                Dim i As Integer = -1
                Do
                    i += 1
                    If InStr(LCase(sNext), sSortedRes(i)) > 0 Then sFinalLink = sNext
                Loop Until sFinalLink <> "" Or i >= Common.UpBound(sSortedRes, 1)

                ' Removing every copy of the tested link lets GetNextPossibility return the next
                ' one. The loop ends on a match or when no link is left.
                sWebPageText = Replace(sWebPageText, sNext, "")
                sNext = GetNextPossibility(sWebPageText)

            Loop While sFinalLink = "" And sNext <> "N/A"

            If sFinalLink = "" Then sFinalLink = sFirstLink

        End If

        Return sFinalLink

    End Function

    ''' <summary>
    ''' Returns the first quoted link ending in .html or .htm, skipping any that contain "http", so
    ''' only relative links come back. For example, in a page with href="tv/small.html", the text up
    ''' to the link's end is reversed, cut at the first quote and reversed back, giving
    ''' "tv/small.html".
    ''' </summary>
    Private Function GetNextPossibility(ByVal htmltext As String) As String

        Dim sNext As String

        Dim sSearch As String

        Do

            sNext = htmltext


            sSearch = ".html"

            ' Double-quoted .html links are tried first, then single-quoted .html, then
            ' double-quoted .htm.
            If InStr(sNext, sSearch & """") > 0 Then

                sNext = Common.GetSubString(sNext, "", sSearch & """") & sSearch
                sNext = StrReverse(sNext)
                sNext = Common.GetSubString(sNext, "", """")

            ElseIf InStr(sNext, sSearch & "'") > 0 Then

                sSearch = ".html"

                sNext = Common.GetSubString(sNext, "", sSearch & "'") & sSearch
                sNext = StrReverse(sNext)
                sNext = Common.GetSubString(sNext, "", "'")

            Else

                sSearch = ".htm"

                sNext = Common.GetSubString(sNext, "", sSearch & """") & sSearch
                sNext = StrReverse(sNext)
                sNext = Common.GetSubString(sNext, "", """")

            End If

            If sNext <> "N/A" Then sNext = StrReverse(sNext)

            ' Absolute links are removed from the local copy and the search runs again. "N/A"
            ' contains no "http", so the loop also ends when nothing is left.
            htmltext = Replace(htmltext, sNext, "")

        Loop While InStr(sNext, "http") <> 0

        Return sNext
    End Function

    Private Function GetNextLink3(ByVal filepath As String) As String

        Dim sWebPageText As String = Common.ReadTextFile(filepath)
        sWebPageText = Replace(sWebPageText, vbCr, "")
        sWebPageText = Replace(sWebPageText, vbLf, "")

        sWebPageText = Common.GetSubString(sWebPageText, """movie-links""", ">Trailer")

        sWebPageText = Common.GetSubString(sWebPageText, """", """")

        Dim sCheck As String = "hd/"

        If Right(sWebPageText, 3) = sCheck Then
            sWebPageText = Left(sWebPageText, Len(sWebPageText) - Len(sCheck))
        End If

        If sWebPageText <> "N/A" Then sWebPageText = "http://www.apple.com" & sWebPageText

        Return sWebPageText

    End Function

    ' *** GetTrailerFileName1 - Gets the filename of the trailer ***

    Private Function GetTrailerFileName1(ByVal filepath As String) As String

        ' The page is lowercased, so marker matching ignores case and the address returned is
        ' lowercase as well.
        Dim sWebPageText As String = LCase(Common.ReadTextFile(filepath))
        sWebPageText = Replace(sWebPageText, vbCr, "")
        sWebPageText = Replace(sWebPageText, vbLf, "")

        Dim sKey1 As String = "qt_writeobject_xhtml('"

        If InStr(sWebPageText, sKey1) > 0 Then

            ' *** Newly modified trailer webpage ***

            sWebPageText = Common.GetSubStringLastFirst(sWebPageText, sKey1, "');")

            ' The last qt_writeobject_xhtml call is used, and its text up to the first ".mov'" is
            ' the trailer address; without one the result is "N/A".
            Dim sFileExt As String = ".mov"
            sWebPageText = Common.GetSubString(sWebPageText, "", sFileExt & "'")
            If sWebPageText <> "N/A" Then sWebPageText &= sFileExt

            Return sWebPageText

        Else

            ' *** Older trailer webpage ***

            sWebPageText = LCase(Common.ReadTextFile(filepath))

            sWebPageText = Replace(sWebPageText, vbCr, "")
            sWebPageText = Replace(sWebPageText, vbLf, "")

            sKey1 = "<!-- end sitewise -->"

            If InStr(sWebPageText, sKey1) > 0 Then sWebPageText = Common.GetSubString(sWebPageText, sKey1, "")

            Dim sLastText As String
            Dim sEmbedText As String = ""
            Dim bFinished As Boolean = False

            ' Embed blocks with controller false are cut out one at a time and the search repeats,
            ' so the first block with a controller wins. A block ending at </object> is used when
            ' no </embed> follows.
            Do

                sLastText = sEmbedText
                sEmbedText = sWebPageText
                sEmbedText = Common.GetSubString(sEmbedText, "<embed", "</embed>")
                If sEmbedText <> "N/A" Then
                    sEmbedText = "<embed" & sEmbedText & "</embed>"
                Else
                    sEmbedText = sWebPageText
                    sEmbedText = Common.GetSubString(sEmbedText, "<embed", "</object>")
                    If sEmbedText <> "N/A" Then
                        sEmbedText = "<embed" & sEmbedText & "</object>"
                    End If

                End If

                If (InStr(sEmbedText, "controller=""false""") > 0 Or InStr(sEmbedText, "name=""controller"" value=""false""")) Then

                    sWebPageText = Replace(sWebPageText, sEmbedText, "")

                Else

                    bFinished = True

                End If

            Loop While bFinished = False

            ' If the blocks ran out, the last controller-less block seen before that is used.
            If sEmbedText = "N/A" And sLastText <> "N/A" Then sEmbedText = sLastText

            ' An href value is preferred over src, and a value that does not end in ".mov" becomes
            ' "N/A".
            If InStr(sEmbedText, "href") > 0 Then

                sEmbedText = Common.GetSubString(sEmbedText, "href=""", """")

            Else

                sEmbedText = Common.GetSubString(sEmbedText, "src=""", """")

            End If

            If sEmbedText <> "N/A" Then

                Dim sCheck As String = ".mov"

                If InStr(StrReverse(sEmbedText), StrReverse(sCheck)) <> 1 Then
                    sEmbedText = "N/A"
                End If

            End If

            Return sEmbedText

        End If

    End Function

    ' *** GetTrailerFileName2 - Gets the filename of the trailer ***

    Private Function GetTrailerFileName2(ByVal infilepath As String, ByVal outfilepath As String) As String

        ' The downloaded file's bytes are read as text and reversed, so the search finds the last
        ' ".mov" in the file.
        Dim sInFile As String = Common.ReadBinaryAsTextFile(infilepath)
        Dim sOutFile As String

        Dim sFileExt As String

        sFileExt = ".mov"
        sInFile = StrReverse(sInFile)
        sInFile = Common.GetSubString(sInFile, StrReverse(sFileExt), "")

        If sInFile <> "N/A" Then

            ' Walks back from ".mov" while characters are letters, digits, "_" or "-", so the name
            ' stops at the first other byte or at the start of the text.
            Dim i As Integer = 0
            Do
                i += 1
            Loop Until i > Len(sInFile) OrElse InStr("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_-", Mid(sInFile, i, 1)) = 0

            sInFile = Mid(sInFile, 1, i - 1)

            sInFile = StrReverse(sInFile) & sFileExt

            ' A single leading "0", "_" or "-" is dropped from the name.
            If InStr("0_-", Mid(sInFile, 1, 1)) > 0 Then sInFile = Mid(sInFile, 2, Len(sInFile))

            sOutFile = outfilepath

            sOutFile = StrReverse(sOutFile)
            sOutFile = Common.GetSubString(sOutFile, "/", "")
            If sOutFile <> "N/A" Then

                sOutFile = "/" & sOutFile
                sOutFile = StrReverse(sOutFile)

                Return sOutFile & sInFile

            Else
                Return "N/A"
            End If

        Else
            Return "N/A"
        End If

    End Function

#End Region

#End Region

#Region " IDisposable "

    ''' <summary>
    ''' Deletes every file in the temp folder with one of the three suffixes, not only those from
    ''' this run. This also clears the search pages that GetTrailer reuses.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Common.DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT1)
        Common.DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT2)
        Common.DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT3)
    End Sub

#End Region

End Class

' Looks up a trailer for each movie in the media library by querying the trailer site's quick-find
' search, matching returned titles against rewritten variants of the library title, and following
' the matched page down to a .mov file. The constructor drives everything: for each alias it calls
' GetTrailer, which caches the search and page responses in temp files and resolves a file URL
' through GetNextLink and GetTrailerFileName1, 2 and 3. The result is either downloaded into the
' trailer folder or returned as a URL, then recorded in two media tags. Temp files persist across
' calls for the same title and are removed by Dispose unless debug mode is forced.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Threading
Imports ixnerel.Common
Imports System.Web.HttpUtility

Public Class AppleTrailers
    Implements IDisposable

#Region " DEBUG & Variable Declarations "
    '================================================================================================================
    ' DEBUG & Variable Declarations
    '================================================================================================================
    'Class Constants
    Private Const DEBUG_ON As Boolean = False
    ''' <summary>
    ''' Prefix for every log entry written by this class, so its lines can be told apart in the
    ''' shared log.
    ''' </summary>
    Private Const SOURCE_LABEL As String = "[AppleTrailers]"

    ''' <summary>
    ''' The search index file is TEMP_FILE_NAME + cleaned title + "-Index.tmp", while page files are
    ''' cleaned title + "-apple1.tmp" or "-apple2.tmp"; Dispose deletes by exactly these patterns,
    ''' so any change here must keep them matching.
    ''' </summary>
    Private Const TEMP_FILE_NAME As String = "AppleTrailers-"
    Private Const TEMP_FILE_EXT As String = ".tmp"
    Private Const TEMP_FILE_EXT1 As String = "-apple1" & TEMP_FILE_EXT
    Private Const TEMP_FILE_EXT2 As String = "-apple2" & TEMP_FILE_EXT
    ''' <summary>
    ''' Tag name that receives "Yes" or "No" for each processed title, next to the configurable
    ''' trailer tag.
    ''' </summary>
    Private Const TRAILER_AVAILABLE As String = "Trailer"

    Private Const APPLE_ROOT As String = "http://www.apple.com"

    ''' <summary>
    ''' Passed as the user agent text for every page download; binary downloads go through a call
    ''' that takes no user agent.
    ''' </summary>
    Private Const APPLE_USERAGENT As String = "User-Agent: iTunes/7.0 (Windows)"
    ''' <summary>
    ''' Logged under a title when no trailer could be resolved.
    ''' </summary>
    Private Const NOT_FOUND_TEXT As String = "[Not Found]"

    'objects passed to class from calling module
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    Private sTrailerMovieTag As String
    Private sTempFolderPath As String
    Private sTrailerFolderPath As String
    ''' <summary>
    ''' True means the movie is saved into sTrailerFolderPath and the tag stores that local path;
    ''' False means nothing is downloaded and the tag stores the remote URL. It also changes how
    ''' GetTrailerFileName1 extracts links.
    ''' </summary>
    Private sDownloadFile As Boolean
    ''' <summary>
    ''' Index 0 to 5 into the six-entry resolution arrays of GetTrailerFileName1 and
    ''' GetTrailerFileName3; it is the highest quality tried, and lower entries are used when it is
    ''' absent.
    ''' </summary>
    Private byResolutionQuality As Byte
    ''' <summary>
    ''' Compared with the literal string "True"; any other value makes titles that already have a
    ''' trailer tag value be skipped.
    ''' </summary>
    Private sPreferred As String
    Private bForceDebugMode As Boolean
#End Region

#Region " Constructors & Destructors "
    '================================================================================================================
    ' Name:     Public Sub New(ByRef newMediaLibrary) 
    ' Summary:
    ' Listing of trailers:  http://www.apple.com/trailers/home/xml/current.xml
    '================================================================================================================
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, _
                   ByVal TrailerMovieTag As String, _
                   ByVal TempFolderPath As String, _
                   ByVal TrailerFolderPath As String, _
                   ByVal DownloadFile As Boolean, _
                   ByVal ResolutionQuality As Byte, _
                   ByVal Preferred As String, _
                   Optional ByVal ForceDebugMode As Boolean = False)
        'save in class variable all objects passed
        oMediaLibrary = newMediaLibrary
        ' All work happens inside the constructor; after it returns, the instance is kept only so
        ' Dispose can remove the temp files.
        oLogFile = newLogFile
        sTrailerMovieTag = TrailerMovieTag
        sTempFolderPath = TempFolderPath
        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadFile
        byResolutionQuality = ResolutionQuality
        sPreferred = Preferred
        bForceDebugMode = ForceDebugMode

        'Add iTMI Tags if not yet present in collection
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        ' Both tags are registered before the loop so AddMediaValue below always targets known
        ' tags.
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)

        oLogFile.AddEntry(SOURCE_LABEL & " Searching for trailers ...")

        'get DVD Alias and get Apple Trailers Movie Info
        Dim iMovieAlias As Object
        Dim sMediaAliases As Object = oMediaLibrary.GetUniqueMediaAliases(False)
        Dim sTrailerDownloadHttp As Object

        ' Walks the first dimension of the alias array; each alias is one movie title that is
        ' looked up independently.
        For iMovieAlias = 0 To UpBound(sMediaAliases, 1)
            '20080110
            If sPreferred <> "True" Then
                'continue only if no trailer yet found
                If oMediaLibrary.GetMediaValue(sMediaAliases(iMovieAlias), sTrailerMovieTag).Trim <> "" Then
                    Continue For
                End If
            End If
            ' The title is logged in quotes before lookup so a following "[Not Found]" line
            ' belongs to it.
            oLogFile.AddEntry(vbTab & CChar("""") & sMediaAliases(iMovieAlias) & CChar(""""))
            If sDownloadFile Then
                ' In download mode, GetTrailer returns "" even on success, so the presence of the
                ' .mov file is the only success signal. An existing file skips the lookup
                ' entirely, and a missing one gets a single retry.
                If Not FileExists(sTrailerFolderPath & CleanUpFileName(sMediaAliases(iMovieAlias)) & ".mov") Then
                    GetTrailer(sMediaAliases(iMovieAlias))
                    If Not FileExists(sTrailerFolderPath & CleanUpFileName(sMediaAliases(iMovieAlias)) & ".mov") Then
                        GetTrailer(sMediaAliases(iMovieAlias))
                    End If
                End If
                If FileExists(sTrailerFolderPath & CleanUpFileName(sMediaAliases(iMovieAlias)) & ".mov") Then
                    oMediaLibrary.AddMediaValue(sMediaAliases(iMovieAlias), sTrailerMovieTag, _
                    sTrailerFolderPath & CleanUpFileName(sMediaAliases(iMovieAlias)) & ".mov")
                    oMediaLibrary.AddMediaValue(sMediaAliases(iMovieAlias), TRAILER_AVAILABLE, "Yes")
                Else
                    oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                    ' "No" is written only when the trailer tag is still blank, so a failed lookup
                    ' never contradicts a value found in an earlier run.
                    If oMediaLibrary.GetMediaValue(sMediaAliases(iMovieAlias), sTrailerMovieTag).Trim = "" Then
                        oMediaLibrary.AddMediaValue(sMediaAliases(iMovieAlias), TRAILER_AVAILABLE, "No")
                    End If
                End If
            Else
                ' In URL mode, GetTrailer returns the file URL or "" on any failure; one retry is
                ' made before giving up.
                sTrailerDownloadHttp = GetTrailer(sMediaAliases(iMovieAlias))
                If sTrailerDownloadHttp = "" Then
                    sTrailerDownloadHttp = GetTrailer(sMediaAliases(iMovieAlias))
                End If
                If sTrailerDownloadHttp <> "" Then    'Apple Trailer Found
                    oMediaLibrary.AddMediaValue(sMediaAliases(iMovieAlias), sTrailerMovieTag, sTrailerDownloadHttp)
                    oMediaLibrary.AddMediaValue(sMediaAliases(iMovieAlias), TRAILER_AVAILABLE, "Yes")
                Else
                    oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                    If oMediaLibrary.GetMediaValue(sMediaAliases(iMovieAlias), sTrailerMovieTag).Trim = "" Then
                        oMediaLibrary.AddMediaValue(sMediaAliases(iMovieAlias), TRAILER_AVAILABLE, "No")
                    End If
                End If
            End If
        Next

        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")

        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Normalizes the title into a search query, fetches the site's quick-find results, and scans
    ''' each result entry for a title match. On a match it resolves the .mov URL, checking the
    ''' reported file size, and returns the URL or downloads the file. Returns "" when nothing
    ''' matches, when a size check fails twice, and whenever the file was downloaded.
    ''' </summary>
    Private Function GetTrailer(ByVal movietitle As String) As String
        '20080115
        '20080117 - Added additional checks for after successful load of applw.com page check for empty page (html)
        'Launch App: http://www.apple.com/trailers/home/scripts/quickfind.php?callback=searchCallback&q=Ghost%20Rider
        Dim sAppleTrailerSourceCodeFile As Object
        Dim sAppleTrailerDownloadTmp1 As String
        Dim sAppleTrailerDownloadTmp2 As String
        Dim sSearchText As String
        Dim sAppleTrailersFinderIndex As String
        Dim sAppleFilePageString As Object
        Dim sAppleTitle As String
        Dim sMovieTitle As String
        Dim oAppleMovieDownloadHttp As Object
        Dim sAppleTrailerFileName As String
        Dim oAppleFileSize As Object
        Dim oFoundIndex As Object
        Dim sMovieFileName As Object
        Dim sMoveFirst As Object
        Dim sMoveLast As Object

        'set work variables
        sAppleTrailersFinderIndex = sTempFolderPath & TEMP_FILE_NAME & CleanUpFileName(movietitle) & "-Index" & TEMP_FILE_EXT
        ' Temp paths depend only on the cleaned title, so a repeated call for the same title, such
        ' as the constructor's retry, reads the pages already on disk instead of fetching them
        ' again.
        sAppleTrailerDownloadTmp1 = sTempFolderPath & CleanUpFileName(movietitle) & TEMP_FILE_EXT1
        sAppleTrailerDownloadTmp2 = sTempFolderPath & CleanUpFileName(movietitle) & TEMP_FILE_EXT2

        'clean up movie title for finding its apple trailer
        sMovieTitle = movietitle.Replace(":", " ").Replace("-", " ").Replace("  ", " ").Replace("&", " and ").Replace(Chr(160), " ").Replace(Chr(146), "'")
        ' Each of these tags is 5 characters long, so "Heat (OV)" becomes "Heat". This shortened
        ' form is used only for the search query; matching below starts again from the untouched
        ' title.
        If sMovieTitle.EndsWith(" (OV)") Or sMovieTitle.EndsWith(" (NL)") Or sMovieTitle.EndsWith(" (BE)") Then
            sMovieTitle = sMovieTitle.Substring(0, sMovieTitle.Length - 5).Trim
        End If
        ' Cutting 3 characters and trimming handles all three forms: "Up 3D", "Up 3-D" and "Up 3
        ' D" all become "Up".
        If sMovieTitle.EndsWith(" 3D") Or sMovieTitle.EndsWith(" 3-D") Or sMovieTitle.EndsWith(" 3 D") Then
            sMovieTitle = sMovieTitle.Substring(0, sMovieTitle.Length - 3).Trim
        End If
        sSearchText = ", The"
        ' Reversing turns the trailing ", The" into a leading prefix that InStr can test at
        ' position 1, case-insensitively. For example "Matrix, The" becomes "The Matrix".
        If InStr(StrReverse(sMovieTitle), StrReverse(sSearchText), CompareMethod.Text) = 1 Then
            sMovieTitle = StrReverse(sMovieTitle)
            sMovieTitle = GetSubString(sMovieTitle, StrReverse(sSearchText), "")
            sMovieTitle = "The " & StrReverse(sMovieTitle)
        End If
        sSearchText = ", A"
        If InStr(StrReverse(sMovieTitle), StrReverse(sSearchText), CompareMethod.Text) = 1 Then
            sMovieTitle = StrReverse(sMovieTitle)
            sMovieTitle = GetSubString(sMovieTitle, StrReverse(sSearchText), "")
            sMovieTitle = "A " & StrReverse(sMovieTitle)
        End If
        sSearchText = ", Der"
        If InStr(StrReverse(sMovieTitle), StrReverse(sSearchText), CompareMethod.Text) = 1 Then
            sMovieTitle = StrReverse(sMovieTitle)
            sMovieTitle = GetSubString(sMovieTitle, StrReverse(sSearchText), "")
            sMovieTitle = "Der " & StrReverse(sMovieTitle)
        End If
        Dim sRomanNumberals() As String = {"i", "ii", "iii", "iv", "v", "vi", "vii", "viii", "ix", "x"}
        Dim iSpaceIndex As Integer
        Dim sTempStringChar As String
        ' A trailing word that is numeric or a Roman numeral i to x is dropped, so "Rocky IV"
        ' searches as "Rocky" and "Saw 3" as "Saw". This widens the search results. LastIndexOf >
        ' 0 requires a space after the first character.
        If sMovieTitle.LastIndexOf(" ") > 0 Then
            iSpaceIndex = sMovieTitle.LastIndexOf(" ")
            sTempStringChar = sMovieTitle.Substring(iSpaceIndex + 1, sMovieTitle.Length - (iSpaceIndex + 1))
            If IsNumeric(sTempStringChar) OrElse Array.IndexOf(sRomanNumberals, sTempStringChar.ToLower) >= 0 Then
                sMovieTitle = sMovieTitle.Substring(0, iSpaceIndex)
            End If
        End If

        'Job: Get Apple Trailers source code file. On date last updated file changes with 
        ' "http://www.apple.com/trailers/home/scripts/quickfind.php?q=" & movietitle.replace(":","").replace(" ","+")

        If Not FileExists(sAppleTrailersFinderIndex) Then
            ' The search response is fetched only once per title and cached in the index file;
            ' later calls reuse it until Dispose removes it.
            SaveWebPageToFile_UserAgent(sAppleTrailersFinderIndex, "http://www.apple.com/trailers/home/scripts/quickfind.php?q=" & CleanUpURL(sMovieTitle, False), APPLE_USERAGENT, True)
        End If

        sAppleTrailerSourceCodeFile = ReadTextFile(sAppleTrailersFinderIndex)

        ' Each result entry starts with {"title": and is taken up to the next "}]", so an entry's
        ' location field is read from its own text.
        sSearchText = "{""title"":"
        oFoundIndex = sAppleTrailerSourceCodeFile.ToString.IndexOf(sSearchText)
        Do While oFoundIndex >= 0
            ' Cutting the text so the current entry starts at position 0 is what lets the search
            ' from position 2 at the bottom of the loop find the next entry.
            sAppleTrailerSourceCodeFile = sAppleTrailerSourceCodeFile.ToString.Substring(oFoundIndex)
            sAppleFilePageString = GetSubString(sAppleTrailerSourceCodeFile, "", "}]")
            sAppleTitle = GetSubString(sAppleFilePageString, "{""title"":""", """")
            ' The catalogue title is URL-decoded and has escaped slashes and non-breaking spaces
            ' normalized, but it is not HTML-decoded.
            sAppleTitle = UrlDecode(sAppleTitle).Replace(Chr(160), " ").Replace("\/", "/")

            ' Each entry is compared starting from the original library title, decoded from HTML
            ' and URL form. Every fallback below then rewrites sMovieTitle and keeps the earlier
            ' rewrites, so later attempts combine all previous changes.
            sMovieTitle = movietitle
            sMovieTitle = HtmlDecode(sMovieTitle)
            sMovieTitle = UrlDecode(sMovieTitle)

            ' GetNextLink returns "N/A" unless the two titles are equal ignoring case; every
            ' fallback below runs only while that is still the result.
            oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)

            '3-18 -> 3-18 (OV)
            If oAppleMovieDownloadHttp = "N/A" Then
                sMovieTitle = sMovieTitle.Replace(" & ", " and ")
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                If sMovieTitle.EndsWith(" (OV)") Or sMovieTitle.EndsWith(" (NL)") Or sMovieTitle.EndsWith(" (BE)") Then
                    sMovieTitle = sMovieTitle.Substring(0, sMovieTitle.Length - 5).Trim
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = ", The"
                ' Unlike the query cleanup above, this InStr uses the default comparison, so only
                ' an exact-case ", The" is moved.
                If InStr(StrReverse(sMovieTitle), StrReverse(sSearchText)) = 1 Then
                    sMovieTitle = StrReverse(sMovieTitle)
                    sMovieTitle = GetSubString(sMovieTitle, StrReverse(sSearchText), "")
                    sMovieTitle = "The " & StrReverse(sMovieTitle)
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = ", A"
                ' Here the trailing ", A" is simply removed and no leading "A " is added, so
                ' "Beautiful Mind, A" is tried as "Beautiful Mind".
                If InStr(StrReverse(sMovieTitle), StrReverse(sSearchText)) = 1 Then
                    sMovieTitle = StrReverse(sMovieTitle)
                    sMovieTitle = GetSubString(sMovieTitle, StrReverse(sSearchText), "")
                    sMovieTitle = StrReverse(sMovieTitle)
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = ": Number Two"
                If InStr(sMovieTitle, sSearchText) > 0 Then
                    ' For example "Austin Powers: Number Two" is tried as "Austin Powers 2".
                    sMovieTitle = Replace(sMovieTitle, sSearchText, " 2")
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = " 3: "
                If InStr(sMovieTitle, sSearchText) > 0 Then
                    ' Drops a sequel number placed before a colon, so "Title 3: Subtitle" is tried
                    ' as "Title: Subtitle".
                    sMovieTitle = Replace(sMovieTitle, sSearchText, ": ")
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = " and "
                ' Applies only to titles that already contain ", " and " and "; it puts a comma
                ' before " and " so a list-style title can match the form that carries a serial
                ' comma.
                If InStr(sMovieTitle, sSearchText) > 0 And InStr(sMovieTitle, ", ") > 0 Then
                    sMoveFirst = GetSubStringFirstLast(sMovieTitle, "", sSearchText)
                    sMoveFirst = sMoveFirst & ","
                    sMoveLast = GetSubStringLastFirst(sMovieTitle, sSearchText, "")
                    sMovieTitle = sMoveFirst & sSearchText & sMoveLast
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = " and "
                If InStr(sMovieTitle, sSearchText) > 0 Then
                    ' Only the first " and " becomes "&amp;"; the catalogue title is URL-decoded
                    ' but not HTML-decoded, so an entity there stays as text.
                    sMovieTitle = Replace(sMovieTitle, sSearchText, " &amp; ", 1, 1)
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = ": "
                If InStr(sMovieTitle, sSearchText) > 0 Then
                    ' Tries a dash in place of the colon, and the next step removes the dash, so
                    ' "X: Y" is tried as "X - Y" and then as "X Y".
                    sMovieTitle = Replace(sMovieTitle, sSearchText, " - ")
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                sSearchText = " - "
                If InStr(sMovieTitle, sSearchText) > 0 Then
                    sMovieTitle = Replace(sMovieTitle, sSearchText, " ")
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                ' Swaps plain apostrophes for the Chr(146) apostrophe, the reverse of the query
                ' cleanup, for catalogue titles that use that character.
                sMovieTitle = sMovieTitle.Replace("'"c, Chr(146))
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            If oAppleMovieDownloadHttp = "N/A" Then
                If sMovieTitle.EndsWith(" 3D") Or sMovieTitle.EndsWith(" 3-D") Or sMovieTitle.EndsWith(" 3 D") Then
                    sMovieTitle = sMovieTitle.Substring(0, sMovieTitle.Length - 3).Trim
                End If
                ' Both sides lose their 3D marker; a catalogue title "Up: 3D" becomes "Up", which
                ' matches a library title "Up 3D".
                If sAppleTitle.EndsWith(": 3D") Or sAppleTitle.EndsWith(": 3-D") Then
                    sAppleTitle = sAppleTitle.Substring(0, sAppleTitle.Length - 3).Trim.Replace(":", "")
                End If
                oAppleMovieDownloadHttp = GetNextLink(sAppleTitle, sMovieTitle, sAppleFilePageString)
            End If

            '20080117
            If oAppleMovieDownloadHttp <> "N/A" Then
                ' The matched page is cached in the first temp file and fetched at most twice, 2
                ' seconds apart.
                If Not FileExists(sAppleTrailerDownloadTmp1) Then
                    SaveWebPageToFile_UserAgent(sAppleTrailerDownloadTmp1, oAppleMovieDownloadHttp, APPLE_USERAGENT, True)
                    If Not FileExists(sAppleTrailerDownloadTmp1) Then
                        System.Threading.Thread.Sleep(2000)
                        SaveWebPageToFile_UserAgent(sAppleTrailerDownloadTmp1, oAppleMovieDownloadHttp, APPLE_USERAGENT, True)
                    End If
                End If

                'First check to see if need to redirect with apple preapre page information
                'If iTunes click 480p, 720p or 1080p option apple launches a movie prepare page now and then displays the movie
                sAppleTrailerFileName = GetTrailerFileName1(sAppleTrailerDownloadTmp1, False, False)
                If sAppleTrailerFileName = "N/A" Then
                    Dim bXml As Boolean = GetTrailerFileName3(sAppleTrailerDownloadTmp1, oAppleMovieDownloadHttp)
                    sAppleTrailerFileName = GetTrailerFileName1(sAppleTrailerDownloadTmp1, bXml, True)
                End If
                If sAppleTrailerFileName <> "N/A" Then

                    'save temp file (or get temp file if available)
                    sMovieFileName = CleanUpFileName(movietitle) & ".mov"
                    ' A negative size is treated as a failed request; after one retry 2 seconds
                    ' later, this title gives up with "" and no further entries are tried.
                    oAppleFileSize = HttpFileSize(sAppleTrailerFileName)
                    If oAppleFileSize < 0 Then
                        Thread.Sleep(2000)
                        oAppleFileSize = HttpFileSize(sAppleTrailerFileName)
                        If oAppleFileSize < 0 Then
                            Return ""
                        End If
                    End If
                    ' Anything over 5000 bytes counts as the movie itself. A smaller file is taken
                    ' to be a reference file whose contents name the real movie, so it is
                    ' downloaded and parsed by GetTrailerFileName2.
                    If oAppleFileSize > 5000 Then
                        'load actual trailer movie
                        If sDownloadFile Then
                            ' The return value is "" even on success; the constructor checks for
                            ' the saved file instead.
                            SaveWebBinaryToFile(sTrailerFolderPath & sMovieFileName, sAppleTrailerFileName)
                            Return ""
                        Else
                            Return sAppleTrailerFileName
                        End If
                    Else
                        If Not FileExists(sAppleTrailerDownloadTmp2) Then
                            SaveWebBinaryToFile(sAppleTrailerDownloadTmp2, sAppleTrailerFileName)
                            If Not FileExists(sAppleTrailerDownloadTmp2) Then
                                System.Threading.Thread.Sleep(2000)
                                SaveWebBinaryToFile(sAppleTrailerDownloadTmp2, sAppleTrailerFileName)
                            End If
                        End If
                        ' The resolved URL replaces the reference URL and goes through the same
                        ' size check.
                        sAppleTrailerFileName = GetTrailerFileName2(sAppleTrailerDownloadTmp2, sAppleTrailerFileName)
                        If sAppleTrailerFileName <> "N/A" Then
                            'check if there is actual movie there
                            oAppleFileSize = HttpFileSize(sAppleTrailerFileName)
                            If oAppleFileSize < 0 Then
                                Thread.Sleep(2000)
                                oAppleFileSize = HttpFileSize(sAppleTrailerFileName)
                                If oAppleFileSize < 0 Then
                                    Return ""
                                End If
                            End If
                            '20080202
                            If oAppleFileSize > 5000 Then
                                'load actual trailer movie
                                If sDownloadFile Then
                                    SaveWebBinaryToFile(sTrailerFolderPath & sMovieFileName, sAppleTrailerFileName)
                                    Return ""
                                Else
                                    Return sAppleTrailerFileName
                                End If
                            Else
                                ' When the resolved file is still small, the cached reference file
                                ' is replaced with this new small file and parsed once more. The
                                ' result is used without a further size check.
                                DeleteFileSpec(sAppleTrailerDownloadTmp2)
                                SaveWebBinaryToFile(sAppleTrailerDownloadTmp2, sAppleTrailerFileName)
                                If Not FileExists(sAppleTrailerDownloadTmp2) Then
                                    System.Threading.Thread.Sleep(2000)
                                    SaveWebBinaryToFile(sAppleTrailerDownloadTmp2, sAppleTrailerFileName)
                                End If

                                sAppleTrailerFileName = GetTrailerFileName2(sAppleTrailerDownloadTmp2, sAppleTrailerFileName)
                                If sAppleTrailerFileName <> "N/A" Then
                                    If sDownloadFile Then
                                        SaveWebBinaryToFile(sTrailerFolderPath & sMovieFileName, sAppleTrailerFileName)
                                        Return ""
                                    Else
                                        Return sAppleTrailerFileName
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            sSearchText = "{""title"":"
            ' The text still begins with the current entry, so searching from index 2 skips its
            ' own marker and lands on the next entry, or returns -1 to end the loop.
            oFoundIndex = sAppleTrailerSourceCodeFile.ToString.IndexOf(sSearchText, 2)
        Loop

        ' Reached when no result entry matched, or when a matched entry did not lead to a usable
        ' file.
        Return ""

    End Function

    ''' <summary>
    ''' Builds the absolute page URL from the entry's "location" value, with escaped slashes
    ''' restored, but only when the titles are equal ignoring case. Otherwise, or when there is no
    ''' location field, it returns "N/A".
    ''' </summary>
    Private Function GetNextLink(ByVal appletitle As String, ByVal moviename As String, ByVal moviedata As String) As String
        Dim appleDownloadUri As String = "N/A"
        If appletitle.ToLower = moviename.ToLower Then
            appleDownloadUri = GetSubString(moviedata, """location"":""", """")
            If appleDownloadUri <> "N/A" Then
                appleDownloadUri = APPLE_ROOT & appleDownloadUri.Replace("\/", "/")
            End If
        End If
        Return appleDownloadUri
    End Function

    Private Function GetTrailerFileName1(ByVal filepath As String, ByVal xml As Boolean, ByVal last As Boolean) As String
        '20080117
        'resolution <a href="url_path"> (640.mov never used)
        Dim sTempString As String
        Dim sGetTrailerFileName As String

        'initialize variables
        Dim byResolutionInc As Object
        Dim sFullPageOrLineBreaks As Object

        'Step 1: Read in file listing and set quality resoltion array
        Dim sVideoSuffix As String = "640.mov"
        If xml Then
            sVideoSuffix = "640w.mov"
        End If
        ' The quality index picks the starting suffix and the loop walks down to the first one
        ' present. With quality 4 on a page containing only "480.mov", it tries "720p.mov",
        ' "480p.mov" and "640.mov", then uses "480.mov".
        Dim sResolutionArray() As Object = {"320.mov", "480.mov", sVideoSuffix, "480p.mov", "720p.mov", "1080p.mov"}
        sFullPageOrLineBreaks = ReadTextFile(filepath)
        byResolutionInc = byResolutionQuality
        sTempString = sResolutionArray(byResolutionInc)
        Do While (InStr(sFullPageOrLineBreaks, sTempString, CompareMethod.Binary) = 0 And byResolutionInc > 0)
            byResolutionInc -= 1
            sTempString = sResolutionArray(byResolutionInc)
        Loop
        ' When no listed suffix is present, any ".mov" is accepted.
        If InStr(sFullPageOrLineBreaks, sTempString, CompareMethod.Binary) = 0 Then
            sTempString = ".mov"
        End If
        'Determine end of desired filename
        'Get starting location (link)
        sGetTrailerFileName = "N/A"
        If sTempString = ".mov" Then    'Not Xml
            If byResolutionQuality < 3 OrElse Not sDownloadFile Then
                sGetTrailerFileName = GetSubString(sFullPageOrLineBreaks, "href:", sTempString)
                If sGetTrailerFileName = "N/A" Then
                    sGetTrailerFileName = GetSubString(sFullPageOrLineBreaks, "href:", sTempString)
                End If
            Else
                sGetTrailerFileName = GetSubStringFirstLast(sFullPageOrLineBreaks, "", sTempString)
            End If
        Else
            sGetTrailerFileName = GetSubStringFirstLast(sFullPageOrLineBreaks, "", sTempString)
        End If

        If sGetTrailerFileName <> "N/A" Then
            sGetTrailerFileName &= sTempString
            sTempString = "http://"
            sGetTrailerFileName = GetSubStringLastFirst(sGetTrailerFileName, sTempString, "")
            If sGetTrailerFileName <> "N/A" Then
                sGetTrailerFileName = Replace(sGetTrailerFileName, "//", "/")
                sGetTrailerFileName = sTempString & sGetTrailerFileName
            End If
        End If
        ' A match inside an "/images" path is rejected so image links are never returned.
        If sGetTrailerFileName.IndexOf("/images") > 0 Then
            sGetTrailerFileName = "N/A"
        End If
        ' Final pass: qualities 0 to 2 look for "480p.mov", 3 and 4 for "720p.mov", anything
        ' else for "1080p.mov".
        If last And sGetTrailerFileName = "N/A" Then
            ' Runs only on the caller's second pass, after GetTrailerFileName3 has replaced the
            ' cached page.
            Select Case byResolutionQuality
                Case 0, 1, 2 : sTempString = "480p.mov"
                Case 3, 4 : sTempString = "720p.mov"
                Case Else : sTempString = "1080p.mov"
            End Select
            sGetTrailerFileName = GetSubStringFirstLast(sFullPageOrLineBreaks, "", sTempString)
            If sGetTrailerFileName <> "N/A" Then
                sGetTrailerFileName &= sTempString
                sTempString = "http://"
                sGetTrailerFileName = GetSubStringLastFirst(sGetTrailerFileName, sTempString, "")
                If sGetTrailerFileName <> "N/A" Then
                    sGetTrailerFileName = Replace(sGetTrailerFileName, "//", "/")
                    sGetTrailerFileName = sTempString & sGetTrailerFileName
                End If
            End If
        End If

        Return sGetTrailerFileName
    End Function

    ''' <summary>
    ''' Parses a downloaded reference file as text and joins the movie name found in it to the
    ''' folder part of the reference URL passed as outfilepath. For example ".../foo/ref.mov"
    ''' containing "trailer_h720p.mov" gives ".../foo/trailer_h720p.mov". It returns "N/A" when no
    ''' ".mov" occurs or the URL has no slash.
    ''' </summary>
    Private Function GetTrailerFileName2(ByVal infilepath As String, ByVal outfilepath As String) As String
        '20080112
        'Step 1: Find base filename (case sensitive flobkat to flobka)
        '20080117
        Dim sFolderUrl As Object
        Dim sFileString As Object = ReadBinaryAsTextFile(infilepath)
        Dim iOffset As Object
        Dim sTempString As Object = ".mov"
        ' Reversing makes the search find the last ".mov" in the file and yields the characters in
        ' front of it, read backwards.
        sFileString = StrReverse(sFileString)
        sFileString = GetSubString(sFileString, StrReverse(sTempString), "")
        If sFileString <> "N/A" Then
            iOffset = 0
            ' Walks back through the reversed text while characters are letters, digits, "_" or
            ' "-", so the name stops at the first other character or at the start of the text.
            Do
                iOffset += 1
            Loop While iOffset <= Len(sFileString) AndAlso InStr("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_-", Mid(sFileString, iOffset, 1)) <> 0
            sFileString = Mid(sFileString, 1, iOffset - 1)
            sFileString = StrReverse(sFileString) & sTempString
            ' A single leading digit, underscore or dash left from surrounding bytes is dropped;
            ' only one character is removed.
            If InStr("0123456789_-", Mid(sFileString, 1, 1)) > 0 Then
                sFileString = Mid(sFileString, 2, Len(sFileString))
            End If
            'step 2:  Find http://path
            '20080117
            sFolderUrl = outfilepath
            ' In reversed form, the text after the first "/" is everything up to and including the
            ' last slash of the URL, which is its folder.
            sFolderUrl = StrReverse(sFolderUrl)
            sFolderUrl = GetSubString(sFolderUrl, "/", "")
            If sFolderUrl <> "N/A" Then
                sFolderUrl = "/" & sFolderUrl
                sFolderUrl = StrReverse(sFolderUrl)
                Return sFolderUrl & sFileString
            Else   ' 20080117 - Added
                Return "N/A"
            End If
        Else
            Return "N/A"
        End If
    End Function

    ''' <summary>
    ''' Prepares the cached page for a second link search. If the page names an .xml listing, that
    ''' listing replaces the file and True is returned. Otherwise a resolution sub-page (small,
    ''' medium, large or hd/) under url replaces the file, and False is returned.
    ''' </summary>
    Private Function GetTrailerFileName3(ByVal filepath As String, ByVal url As String) As Boolean
        'Step 1: Read in file listing and set new url
        '<iframe width="300" height="360" frameborder="0"
        'src="paramount/thedepartedxmen3/view.html"
        '20080117
        Dim sIpodSource As Object = ReadTextFile(filepath)
        Dim byResolutionInc As Object
        Dim sIpod As Object = GetSubString(sIpodSource, "itms://", ".xml")
        Dim sTempString As Object
        Dim sIpodHost As String
        If sIpod <> "N/A" Then 'http://trailers.apple.com/trailers/paramount/thedepartedxmen3/thedepartedxmen3-tlr1_320x240.mov
            sIpod = "http://" & sIpod & ".xml"
            If Not sIpod.ToString().ToLower.StartsWith(APPLE_ROOT) Then
                sIpodHost = GetSubString(sIpod, "http://", "/")
                ' Any other host in the listing link is swapped for APPLE_ROOT while the path is
                ' kept.
                sIpod = Replace(sIpod, "http://" & sIpodHost, APPLE_ROOT)
            End If
            If FileExists(filepath) Then
                DeleteFileSpec(filepath)
            End If
            SaveWebPageToFile_UserAgent(filepath, sIpod, APPLE_USERAGENT, True)
            If Not FileExists(filepath) Then
                System.Threading.Thread.Sleep(2000)
                SaveWebPageToFile_UserAgent(filepath, sIpod, APPLE_USERAGENT, True)
            End If
            ' True only when the listing was saved. If it was not, step 2 still works from the
            ' page text read before the file was deleted.
            If FileExists(filepath) Then
                Return True
            End If
        End If

        'Step 2: Look for the page of the desired resolution
        sIpod = sIpodSource
        ' Qualities 3 to 5 all map to "hd/"; the loop walks down to the first page name the source
        ' links to.
        Dim sPageArray() As Object = {"small.html", "medium.html", "large.html", "hd/", "hd/", "hd/"}
        byResolutionInc = byResolutionQuality
        sTempString = "<a href=""" & sPageArray(byResolutionInc)
        Do While (InStr(sIpod, sTempString) = 0 And byResolutionInc > 0)
            byResolutionInc -= 1
            sTempString = sPageArray(byResolutionInc)
        Loop
        If InStr(sIpod, sTempString) > 0 Then
            ' url is the matched page address; a trailing slash is ensured so the sub-page name
            ' joins as a child path.
            If Not url.EndsWith("/") Then
                url &= "/"
            End If
            sIpod = url & sPageArray(byResolutionInc)
            If FileExists(filepath) Then
                DeleteFileSpec(filepath)
            End If
            SaveWebPageToFile_UserAgent(filepath, sIpod, APPLE_USERAGENT, True)
            If Not FileExists(filepath) Then
                System.Threading.Thread.Sleep(300)
                SaveWebPageToFile_UserAgent(filepath, sIpod, APPLE_USERAGENT, True)
            End If
        End If
        ' Step 2 always reports False, even when a sub-page was saved, so the caller's second pass
        ' searches it with the "640.mov" suffix.
        Return False
    End Function
#End Region

#Region " Destructor "
    '================================================================================================================
    ' Name:     Public Sub Dispose 
    '================================================================================================================
    Public Sub Dispose() Implements IDisposable.Dispose
        'all temp files start with "AppleTrailers-"
        If bForceDebugMode Then
            ' With debug mode forced, temp files are kept on disk for inspection.
            Exit Sub
        End If
        ' These three patterns cover the index files and both page files created by GetTrailer.
        DeleteFileSpec(sTempFolderPath & TEMP_FILE_NAME & "*" & TEMP_FILE_EXT)
        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT1)
        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT2)
    End Sub
#End Region

End Class

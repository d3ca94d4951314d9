' Looks up movie trailers on a movie listing website for the titles in a MediaLibrary and records
' them under a configurable tag, plus a "Trailer" tag set to Yes or No. All the work runs inside
' the constructor: it walks the library's unique aliases and calls GetTrailer for each one that
' needs a trailer. GetTrailer matches the title against a cached copy of four listing pages
' (GetNextLink), opens the movie's page and picks a .mov link by quality (GetTrailerFileName). In
' download mode it saves the file, following small responses through GetTrailerFileName2. The
' helpers pass the string "N/A" to mean nothing found, and temp files stay in the temp folder
' until Dispose deletes them by name pattern.
#Region "Namespaces"
Option Explicit On

Imports System
Imports System.IO
Imports System.Windows.Forms
#End Region

Public Class MovieListTrailers : Implements IDisposable
#Region "Class Variables"
    Private Const DEBUG_ON As Boolean = False 'set to true when debugging code
    Private Const SOURCE_LABEL As String = "[MovieListTrailers]"
    Private Const ML_TEMP_NAME As String = "MovieList-"
    Private Const ML_TEMP_EXT As String = ".tmp"
    ''' <summary>
    ''' Per-title temp files are named CleanUpFileName(title) plus this suffix; Dispose removes them
    ''' through a wildcard built on the same text.
    ''' </summary>
    Private Const TEMP_FILE_EXT As String = "-movielist.tmp"
    Private Const TRAILER_AVAILABLE As String = "Trailer"
    Private Const NOT_FOUND_TEXT As String = "[Not Found]"
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    Private sTrailerMovieTag As String
    Private sTempFolderPath As String
    Private sTrailerFolderPath As String
    ''' <summary>
    ''' Despite the "s" prefix this is a Boolean: True saves trailer files to disk, False stores
    ''' only the trailer URL.
    ''' </summary>
    Private sDownloadFile As Boolean
    ''' <summary>
    ''' Used as the starting index into aryQuality in GetTrailerFileName, which then steps down to
    ''' lower entries when the chosen one is missing.
    ''' </summary>
    Private byResolutionQuality As Byte '0=Low, 1=Medium, 2=High
    ''' <summary>
    ''' Compared against the literal string "True", so any other text, including "true" in a
    ''' different case, turns the .mov-only rule off.
    ''' </summary>
    Private sPreferred As String
    ''' <summary>
    ''' Overwritten on every GetTrailer call, so it only ever holds the title currently being
    ''' searched.
    ''' </summary>
    Private sMovieTitle As String

#End Region

#Region "Methods"
#Region "Constructor"
    ''' <summary>
    ''' Does the whole search while the object is being built, so creating an instance runs a full
    ''' pass over the library and leaves its results in the media tags.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, _
                   ByVal TrailerMovieTag As String, ByVal TempFolderPath As String, _
                   ByVal TrailerFolderPath As String, ByVal DownloadFile As Boolean, _
                   ByVal ResolutionQuality As Byte, ByVal Preferred As String)
        'Preferred true then only store .mov files

        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sTrailerMovieTag = TrailerMovieTag
        sTempFolderPath = TempFolderPath
        sTrailerFolderPath = TrailerFolderPath
        sDownloadFile = DownloadFile
        byResolutionQuality = ResolutionQuality
        sPreferred = Preferred
        ' Both tags are registered before any AddMediaValue call in the loop below writes to them.
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)
        oLogFile.AddEntry(SOURCE_LABEL & " Searching for trailers ...")

        Dim i As Object
        Dim sNewLink As String
        Dim aryAliases As Object = oMediaLibrary.GetUniqueMediaAliases(False)

        ' i is declared As Object and is also used to index aryAliases, which relies on late
        ' binding.
        For i = 0 To UpBound(aryAliases, 1)
            If sPreferred = "True" Then 'Only look for .mov trailers
                ' In .mov-only mode, a stored value that does not end in ".mov" (an empty one
                ' included) jumps past the "already has a value" test, so web links or other file
                ' types get searched again and replaced.
                If Not oMediaLibrary.GetMediaValue(aryAliases(i), sTrailerMovieTag).ToLower.EndsWith(".mov") Then GoTo FindTrailer
            End If
            ' Without the .mov-only rule, any title that already has a non-empty trailer value is
            ' skipped.
            If oMediaLibrary.GetMediaValue(aryAliases(i), sTrailerMovieTag) <> "" Then Continue For
FindTrailer:
            oLogFile.AddEntry(vbTab & """" & aryAliases(i) & """")
            ' In download mode GetTrailer's return value is ignored, because every one of its
            ' download paths returns "N/A"; success is judged only by whether
            ' TrailerFolder\CleanName.mov exists afterwards.
            If sDownloadFile Then
                ' If .mov file isn't available then download it and rename trailer to "MovieTitle.mov".
                If Not FileExists(sTrailerFolderPath & CleanUpFileName(aryAliases(i)) & ".mov") Then GetTrailer(aryAliases(i))

                ' If .mov file is available then store its path in the library.
                If FileExists(sTrailerFolderPath & CleanUpFileName(aryAliases(i)) & ".mov") Then
                    ' Because sTrailerFolderPath is joined with the name directly, it must already
                    ' end with a path separator.
                    oMediaLibrary.AddMediaValue(aryAliases(i), sTrailerMovieTag, sTrailerFolderPath & _
                                                CleanUpFileName(aryAliases(i)) & ".mov")
                    oMediaLibrary.AddMediaValue(aryAliases(i), TRAILER_AVAILABLE, "Yes")
                Else
                    oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                    ' A title that keeps an older trailer value is not marked "No", so a failed
                    ' search never downgrades an entry that already had something.
                    If oMediaLibrary.GetMediaValue(aryAliases(i), sTrailerMovieTag).Trim = "" Then _
                        oMediaLibrary.AddMediaValue(aryAliases(i), TRAILER_AVAILABLE, "No")
                End If
            Else
                ' In link mode the result is the direct .mov URL taken from the movie page, or
                ' "N/A".
                sNewLink = GetTrailer(aryAliases(i))
                If sNewLink <> "N/A" Then
                    oMediaLibrary.AddMediaValue(aryAliases(i), sTrailerMovieTag, sNewLink)
                    oMediaLibrary.AddMediaValue(aryAliases(i), TRAILER_AVAILABLE, "Yes")
                Else
                    oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                    If oMediaLibrary.GetMediaValue(aryAliases(i), sTrailerMovieTag).Trim = "" Then _
                        oMediaLibrary.AddMediaValue(aryAliases(i), TRAILER_AVAILABLE, "No")
                End If
            End If
        Next i
        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub
#End Region

#Region "Trailer Functions"
    ''' <summary>
    ''' Each fallback below runs only if the previous one failed, and the edits accumulate on
    ''' sNewMovieTitle. For example, "Avatar 3D (2009)" first becomes "Avatar 3-D (2009)", and the
    ''' next step then works on that text rather than on the original.
    ''' </summary>
    Private Function GetTrailer(ByVal movietitle As String) As String
        Dim sMovieTitleTempFile As String
        Dim sNewMovieTitle As String
        Dim sTrailerLink As String
        Dim sListFile As String
        Dim sListData As String
        Dim sSearchText As String
        Dim sTrailerFileName As String
        sMovieTitle = movietitle

        ' The list file name contains today's date in yyyyMMdd form, so the four listing pages are
        ' downloaded once per day and reused for every title searched that day.
        sListFile = sTempFolderPath & ML_TEMP_NAME & Format(Today(), "yyyyMMdd") & ML_TEMP_EXT
        sMovieTitleTempFile = sTempFolderPath & CleanUpFileName(sMovieTitle) & TEMP_FILE_EXT
        If Not FileExists(sListFile) Then
            ' Each page is saved to the same path and read back before the next download, and then
            ' the combined text is written over that path.
            SaveWebPageToFile(sListFile, "http://www.movie-list.com/comingsoon.php", True)
            sListData = ReadTextFile(sListFile)
            SaveWebPageToFile(sListFile, "http://www.movie-list.com/nowplaying.php", True)
            sListData &= ReadTextFile(sListFile)
            SaveWebPageToFile(sListFile, "http://www.movie-list.com/nowplaying2.php", True)
            sListData &= ReadTextFile(sListFile)
            SaveWebPageToFile(sListFile, "http://www.movie-list.com/nowplaying3.php", True)
            sListData &= ReadTextFile(sListFile)
            WriteTextFile(sListFile, True, sListData)
        End If
        sNewMovieTitle = sMovieTitle
        ' SAMPLE for sTrailerLink = "http://www.movie-list.com/movie/feettoball/feettoball.html"
        sTrailerLink = GetNextLink(sListFile, sNewMovieTitle)
        ' try again after replacing " 3D" with " 3-D"
        If sTrailerLink = "N/A" Then
            sSearchText = " 3D"
            If InStr(sNewMovieTitle, sSearchText) > 0 Then _
                sNewMovieTitle = Replace(sNewMovieTitle, sSearchText, " 3-D")
            sTrailerLink = GetNextLink(sListFile, sNewMovieTitle)
        End If
        ' try again after removing substring after last " ("
        If sTrailerLink = "N/A" Then
            If GetSubStringLastFirst(sNewMovieTitle, " (", ")") <> "N/A" Then _
                sNewMovieTitle = GetSubStringFirstLast(sNewMovieTitle, "", " (")
            sTrailerLink = GetNextLink(sListFile, sNewMovieTitle)
        End If
        ' try again after fixing series
        If sTrailerLink = "N/A" Then
            ' The two Episode rules run in sequence, so "Star Wars: Episode I" becomes "Star Wars
            ' Episode I" and then "Star Wars, Episode I", the form used by the second rule.
            sSearchText = ": Episode "
            If InStr(sNewMovieTitle, sSearchText) > 0 Then _
                sNewMovieTitle = Replace(sNewMovieTitle, sSearchText, " Episode ")
            sSearchText = " Episode "
            If InStr(sNewMovieTitle, sSearchText) > 0 Then _
                sNewMovieTitle = Replace(sNewMovieTitle, sSearchText, ", Episode ")
            sSearchText = " III "
            If InStr(sNewMovieTitle, sSearchText) > 0 Then _
                sNewMovieTitle = Replace(sNewMovieTitle, sSearchText, " 3 ")
            sSearchText = " : "
            If InStr(sNewMovieTitle, sSearchText) > 0 Then _
                sNewMovieTitle = Replace(sNewMovieTitle, sSearchText, ": ")
            sSearchText = " - "
            If InStr(sNewMovieTitle, sSearchText) > 0 Then _
                sNewMovieTitle = Replace(sNewMovieTitle, sSearchText, ": ")
            sTrailerLink = GetNextLink(sListFile, sNewMovieTitle)
        End If
        ' try again after fixing possessive title
        If sTrailerLink = "N/A" Then
            ' Movie "Dr. Katz's Guide to the Sight"
            sSearchText = "'s "
            ' Applies only when the title contains "'s " followed by a space. The title is rebuilt
            ' as the text after that marker, a comma, and then the text before it with "'s" added
            ' back.
            If InStr(sNewMovieTitle, sSearchText) > 0 Then _
                sNewMovieTitle = (GetSubString(sNewMovieTitle, sSearchText, "") & ", " & _
                                  GetSubString(sNewMovieTitle, "", sSearchText) & "'s")
            sTrailerLink = GetNextLink(sListFile, sNewMovieTitle)
        End If

        If sTrailerLink = "N/A" Then _
            Return sTrailerLink

        ' Saves the movie's page into the per-title temp file, which GetTrailerFileName then
        ' reads.
        SaveWebPageToFile(sMovieTitleTempFile, sTrailerLink, True)
        ' SAMPLE for sTrailerFileName = "http://web.movie-list.com/movie/feettoball/feettoball-500k.mov"
        sTrailerFileName = GetTrailerFileName(sMovieTitleTempFile)
        If sTrailerFileName = "N/A" Then Return sTrailerFileName

        If sDownloadFile Then
            Dim sFileNameMov As String = CleanUpFileName(movietitle) & ".mov"
            ' A negative size means the size could not be read; it is retried once, and a second
            ' failure gives up with "N/A".
            Dim lngFileSize As Long = HttpFileSize(sTrailerFileName)
            ' If the file size isn't available on the first pass, try once more
            If lngFileSize < 0 Then
                lngFileSize = HttpFileSize(sTrailerFileName)
                If lngFileSize < 0 Then
                    Return "N/A"
                End If
            End If
            ' Anything over 5000 bytes is treated as the trailer itself and saved as
            ' CleanName.mov. For example, a 12,000,000-byte response is saved directly, while a
            ' 4,200-byte one goes to the temp file and is searched for another .mov name.
            If lngFileSize > 5000 Then
                SaveWebBinaryToFile(sTrailerFolderPath & sFileNameMov, sTrailerFileName)
                Return "N/A"
            Else
                SaveWebBinaryToFile(sMovieTitleTempFile, sTrailerFileName)
                If Not FileExists(sMovieTitleTempFile) Then
                    ' If the first download left no temp file, it waits 300 ms and tries once
                    ' more.
                    System.Threading.Thread.Sleep(300)
                    SaveWebBinaryToFile(sMovieTitleTempFile, sTrailerFileName)
                End If
                ' add the url path prefix to the trailer file name
                sTrailerFileName = GetTrailerFileName2(sMovieTitleTempFile, sTrailerFileName)
                ' check to see If temp file correctly downloaded
                If sTrailerFileName <> "N/A" Then
                    ' SAMPLE for sTrailerFileName = "http://movie-list.com/movie-hand400hsv-mp4.mp4"
                    ' get filesize of new trailer file
                    lngFileSize = HttpFileSize(sTrailerFileName)
                    ' if filesize isn't available then get filesize again
                    If lngFileSize < 0 Then
                        lngFileSize = HttpFileSize(sTrailerFileName)
                        If lngFileSize < 0 Then
                            Return "N/A"
                        End If
                    End If
                    If lngFileSize > 5000 Then
                        SaveWebBinaryToFile(sTrailerFolderPath & sFileNameMov, sTrailerFileName)
                        Return "N/A"
                    Else
                        ' re-download the file
                        DeleteFileSpec(sMovieTitleTempFile)
                        SaveWebBinaryToFile(sMovieTitleTempFile, sTrailerFileName)
                        ' add the url path prefix to the trailer file name
                        sTrailerFileName = GetTrailerFileName2(sMovieTitleTempFile, sTrailerFileName)
                        ' check to see If temp file correctly downloaded
                        If sTrailerFileName <> "N/A" Then
                            SaveWebBinaryToFile(sTrailerFolderPath & sFileNameMov, sTrailerFileName)
                            Return "N/A"
                        End If
                    End If
                End If
            End If
        Else
            Return sTrailerFileName
        End If
    End Function

    Private Function GetTrailerFileName2(ByVal infilepath As String, ByVal outfilepath As String) As String
        Dim sTemp As String
        Dim sTempFileNameMov As String = ReadBinaryAsTextFile(infilepath)
        Dim i As Integer
        ' remove following subtext...
        Dim sSubText As String = ".mov"
        sTempFileNameMov = StrReverse(sTempFileNameMov)
        ' Reversing the text first makes the marker search find the last ".mov" in the original
        ' text and yields the characters just before it, in reverse order.
        sTempFileNameMov = GetSubString(sTempFileNameMov, StrReverse(sSubText), "")
        If sTempFileNameMov <> "N/A" Then
            i = 0
            ' The text is reversed, so this walks backwards from ".mov" until the first
            ' character outside the allowed set or the start of the text. The name is the first
            ' i - 1 characters.
            Do
                i = i + 1
            Loop While i <= Len(sTempFileNameMov) AndAlso InStr("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz_-", _
                Mid(sTempFileNameMov, i, 1)) <> 0
            sTempFileNameMov = Mid(sTempFileNameMov, 1, i - 1)
            sTempFileNameMov = StrReverse(sTempFileNameMov) & sSubText
            ' Only one leading digit, underscore or hyphen is removed; "12abc.mov" becomes
            ' "2abc.mov".
            If InStr("0123456789_-", Mid(sTempFileNameMov, 1, 1)) > 0 Then sTempFileNameMov = Mid(sTempFileNameMov, 2, Len(sTempFileNameMov))
            sTemp = outfilepath
            sTemp = StrReverse(sTemp)
            ' Applied to the reversed URL, this keeps everything before the last "/". Adding "/"
            ' back and reversing again gives the URL's folder with a trailing slash.
            sTemp = GetSubString(sTemp, "/", "")
            If sTemp <> "N/A" Then
                sTemp = "/" & sTemp
                sTemp = StrReverse(sTemp)
                GetTrailerFileName2 = sTemp & sTempFileNameMov
            Else
                GetTrailerFileName2 = "N/A"
            End If
        Else
            GetTrailerFileName2 = "N/A"
        End If
    End Function

    ''' <summary>
    ''' Matching is case-insensitive but needs the exact title between a link's closing
    ''' quote-and-bracket and "&lt;/a&gt;". The link's href is taken as the text after the last
    ''' quote before that title, and a site-relative path is made absolute.
    ''' </summary>
    Private Function GetNextLink(ByVal filepath As String, ByVal fixedtitle As String) As String
        Dim sTemp As String = ReadTextFile(filepath)
        ' Lowercasing the whole page means the returned link path is lowercase as well.
        sTemp = LCase(sTemp)
        sTemp = GetSubString(sTemp, "", """>" & LCase(fixedtitle) & "</a>")
        sTemp = GetSubStringLastFirst(sTemp, """", "")
        If sTemp <> "N/A" Then sTemp = "http://www.movie-list.com" & sTemp
        GetNextLink = sTemp
    End Function

    ''' <summary>
    ''' Returns a .mov URL from a movie page. It tries the trailer section first, then the teaser
    ''' section, then quality labels from byResolutionQuality downwards, and finally any .mov link
    ''' anywhere on the page.
    ''' </summary>
    Private Function GetTrailerFileName(ByVal filepath As String) As String
        Dim iPos
        Dim iOldPos
        Dim sTempString
        Dim aryQuality() As Object = {"(lo-res)", _
                                      "(med-res)", _
                                      "(hi-res)", _
                                      "(480p)", _
                                      "(720p)", _
                                      "(1080p)"}
        Dim i
        Dim sTempFileData As Object = ReadTextFile(filepath)
        Dim sFileTypeExt As Object = ".mov"
        Dim sTemp As Object = sTempFileData
        sTemp = GetSubString(CStr(sTemp), "Quicktime Trailer", "</TD>")

        ' A section with no ".mov" in it is treated as not found, so the teaser section gets a
        ' try.
        If InStr(LCase(sTemp), CStr(sFileTypeExt)) = 0 Then sTemp = "N/A"

        'if trailer doesn't exist the try next extract
        If sTemp = "N/A" Then
            sTemp = sTempFileData
            sTemp = GetSubString(CStr(sTemp), "Quicktime Teaser", "</TD>")
        End If

        If InStr(LCase(sTemp), CStr(sFileTypeExt)) = 0 Then sTemp = "N/A"

        'highest quality
        Try
            ' With byResolutionQuality = 2, "(hi-res)" is tried first, then "(med-res)", then
            ' "(lo-res)". A value above 5 raises an index error, which the Catch turns into "N/A".
            i = byResolutionQuality
            Dim s As Object = sTemp
            Do
                sTempString = "N/A"
                iPos = sTemp.ToString.Length
                sFileTypeExt = aryQuality(CInt(i))
                Do
                    ' Searches backwards from iPos, so the last link with this label on the page
                    ' wins; each miss moves iPos back one position and searches further up.
                    iPos = InStrRev(LCase(sTemp), CStr(sFileTypeExt), CInt(iPos))
                    If iPos > 0 Then
                        ' InStrRev gives a 1-based position, but Substring counts from 0, so the
                        ' slice starts just after "<" and ends just before the label.
                        iOldPos = InStrRev(LCase(sTemp), "<a", CInt(iPos - 1))
                        sTempString = sTemp.ToString.Substring(iOldPos, iPos - iOldPos)
                        ' An anchor whose text up to the label has no ".mov" is skipped, and the
                        ' search continues with earlier matches of the same label.
                        If InStr(LCase(sTempString), ".mov") = 0 Then
                            sTempString = "N/A"
                            iPos = iPos - 1
                        Else
                            sTempString = GetSubString(CStr(sTempString), "=""", """>")
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
                If sTempString <> "N/A" Then
                    ' Cuts off a "?width=" query that follows the .mov name, leaving a bare .mov
                    ' URL.
                    If sTempString.ToString.IndexOf(".mov?width=") > 0 Then sTempString = GetSubString(CStr(sTempString), "", "?width=")
                End If
                If sTempString = "N/A" Then
                    i = i - 1
                    If i < 0 Then
                        sTemp = "N/A"
                        Exit Do
                    Else
                        ' Restores the original section before retrying with the next lower
                        ' quality label.
                        sTemp = s
                    End If
                Else
                    sTemp = sTempString
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sTemp = "N/A"
        End Try

        If sTemp = "N/A" Then
            sTemp = sTempFileData
            sFileTypeExt = ".mov"""
            sTemp = GetSubStringFirstLast(CStr(sTemp), "", CStr(sFileTypeExt))
            If sTemp = "N/A" Then
                sTemp = sTempFileData
                sFileTypeExt = ".mov?"
                sTemp = GetSubStringFirstLast(CStr(sTemp), "", CStr(sFileTypeExt))
            End If
            If sTemp <> "N/A" Then
                sTemp = sTemp & ".mov"
                sFileTypeExt = "http://"
                sTemp = GetSubStringLastFirst(CStr(sTemp), CStr(sFileTypeExt), "")
                If sTemp <> "N/A" Then
                    sTemp = Replace(CStr(sTemp), "//", "/")
                    sTemp = sFileTypeExt & sTemp
                End If
            End If
        End If

        Return CStr(sTemp)
    End Function
#End Region

#Region "IDisposable Implementation"
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' The wildcards match both the daily list files (from any day, not only today) and every
        ' per-title temp file in the temp folder.
        DeleteFileSpec(sTempFolderPath & "MovieList-*.tmp")
        DeleteFileSpec(sTempFolderPath & "*-movielist.tmp")
    End Sub
#End Region

#End Region

End Class

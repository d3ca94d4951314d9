''' <summary>
''' Fills trailer and poster tags for movies in a MediaLibrary by matching their titles against a
''' downloaded film list page. All the work runs in the constructor, and Dispose removes the
''' temporary files it leaves behind. The constructor saves the listing to a daily temp file and
''' cuts it down to the option list. For each media name whose trailer tag is still empty, it asks
''' FindMovie for a film id and retries with the Alias value. A found id is built into a poster link
''' and a trailer link, and the trailer is either downloaded to an .flv file or stored as a link.
''' </summary>
Public Class SFPostersTrailers
    Implements IDisposable

    ' Constants for debugging
    Private Const DEBUG_ON As Boolean = False

    '***************************************************************************
    '***************************************************************************
    '************************** SHOULD NOT CHANGE ******************************
    '***************************************************************************
    '***************************************************************************
    Private Const SOURCE_LABEL As String = "[SFPostersTrailers]"
    ''' <summary>
    ''' Prefix and extension of the daily listing file. Dispose deletes files matching SF-*.tmp in
    ''' the temp folder, so these must stay in step with the name built in the constructor.
    ''' </summary>
    Private Const SF_TEMP_NAME As String = "SF-"
    Private Const SF_TEMP_EXT As String = ".tmp"
    ''' <summary>
    ''' Suffix of other temp files that Dispose also clears from the temp folder.
    ''' </summary>
    Private Const TEMP_FILE_EXT As String = "-sf.tmp"
    ''' <summary>
    ''' Tag set to Yes or No for a movie once a film id is found and a trailer tag is configured.
    ''' </summary>
    Private Const TRAILER_AVAILABLE As String = "Trailer"
    Private Const NOT_FOUND_TEXT As String = "[Not Found]"
    ''' <summary>
    ''' Month-day-year pattern for the listing file name, so the name changes once per day.
    ''' </summary>
    Public Const DATE_FILE_FORMAT As String = "MM-dd-yyy"

    ' Vars
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    Private sTrailerMovieTag As String
    Private sTempFolderPath As String
    Private sTrailerFolderPath As String
    ''' <summary>
    ''' True downloads trailers to .flv files in the trailer folder; False stores only the remote
    ''' link.
    ''' </summary>
    Private sDownloadFile As Boolean

    Private sPosterImageTag As String
    Private sPosterFolderPath As String

    Private sMovieTitle As String

    ''' <summary>
    ''' Does the whole job at construction, so callers should call Dispose afterwards to remove the
    ''' temp files. TempFolderPath and TrailerFolderPath are joined directly to file names, so they
    ''' need a trailing path separator. An empty PosterImageTag or TrailerMovieTag turns that part
    ''' off.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal TempFolderPath As String, _
                   ByVal TrailerMovieTag As String, ByVal TrailerFolderPath As String, _
                   ByVal PosterImageTag As String, ByVal PosterFolderPath As String, ByVal DownloadFile As Boolean)

        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        sTempFolderPath = TempFolderPath
        sTrailerMovieTag = TrailerMovieTag
        sTrailerFolderPath = TrailerFolderPath
        sPosterImageTag = PosterImageTag
        sPosterFolderPath = PosterFolderPath
        sDownloadFile = DownloadFile

        ' Registers the tags, including the fixed Trailer tag, before any values are added to
        ' them.
        oMediaLibrary.AddMediaTag(sTrailerMovieTag)
        oMediaLibrary.AddMediaTag(TRAILER_AVAILABLE)
        oMediaLibrary.AddMediaTag(sPosterImageTag)

        oLogFile.AddEntry(SOURCE_LABEL & " Searching for posters & trailers ...")

        ' Download the film listing page
        Dim MovieListTempFile = sTempFolderPath & SF_TEMP_NAME & Format(Today, DATE_FILE_FORMAT) & SF_TEMP_EXT
        ' The listing is saved to a temp file named SF- plus the formatted date plus .tmp, then
        ' read back as text.
        SaveWebPageToFile(MovieListTempFile, "http://www.sf.se/filmer", True)
        Dim sList As String = ReadTextFile(MovieListTempFile)

        ' Keeps only the text from the filmDirect marker up to the closing select tag, which is
        ' the run of option elements that FindMovie walks.
        sList = GetSubString(sList, "filmDirect", "</select")

        Dim sFilmId As Object
        Dim x As Object, strLink As Object, strPosterLink As Object
        ' Media names are walked by index. Titles whose trailer tag already holds a value are
        ' skipped, so a rerun only handles what is still missing.
        Dim sMediaNames() As String = oMediaLibrary.GetMediaNames()

        ' Find the movie titles
        For x = 0 To UpBound(sMediaNames, 1)

            ' ******************************************************************
            ' ***************** FILL IN TRAILER &/OR POSTER HERE ***************
            ' ******************************************************************
            If oMediaLibrary.GetMediaValue(sMediaNames(x), sTrailerMovieTag) = "" Then
                oLogFile.AddEntry(vbTab & """" & sMediaNames(x) & """")

                ' FindMovie yields Nothing when no option matches. VB's = treats Nothing as equal
                ' to "", so the alias retry and the found check below both catch that case.
                sFilmId = FindMovie(sList, sMediaNames(x))

                ' Try Alias
                If sFilmId = "" Then
                    sFilmId = FindMovie(sList, oMediaLibrary.GetMediaValue(sMediaNames(x), "Alias"))
                End If

                If sFilmId <> "" Then
                    ' The film id goes into both links as is; the poster link repeats it as folder
                    ' and file name, followed by a fixed size suffix.
                    strLink = "http://qstream-down.qbrick.com/00206/" & sFilmId & ".swf"
                    strPosterLink = "http://www.sf.se/sfmedia/external/mediafiles/bilder/filmer/" & sFilmId & "/" & sFilmId & "_105_150.jpg"

                    ' Fill in Poster
                    If sPosterImageTag <> "" Then
                        ' The poster is stored as a remote link and is never downloaded.
                        oMediaLibrary.AddMediaValue(sMediaNames(x), sPosterImageTag, strPosterLink)
                    End If

                    ' Handle trailer
                    If sTrailerMovieTag <> "" Then
                        If sDownloadFile = True Then
                            ' Download the trailer
                            If FileExists(sTrailerFolderPath & CleanUpFileName(sMediaNames(x)) & ".flv") = False Then
                                ' An existing .flv for the cleaned media name is kept and not
                                ' fetched again.
                                SaveWebBinaryToFile(sTrailerFolderPath & CleanUpFileName(sMediaNames(x)) & ".flv", strLink)
                            End If

                            ' Make sure that file was saved
                            If FileExists(sTrailerFolderPath & CleanUpFileName(sMediaNames(x)) & ".flv") = True Then
                                ' Yes is set only when the file exists after the download attempt.
                                ' A failed download leaves the trailer tag empty, so the title is
                                ' tried again on the next run.
                                oMediaLibrary.AddMediaValue(sMediaNames(x), sTrailerMovieTag, sTrailerFolderPath & CleanUpFileName(sMediaNames(x)) & ".flv")
                                oMediaLibrary.AddMediaValue(sMediaNames(x), TRAILER_AVAILABLE, "Yes")
                            Else
                                oMediaLibrary.AddMediaValue(sMediaNames(x), TRAILER_AVAILABLE, "No")
                                oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                            End If
                        Else
                            If strLink <> "N/A" Then
                                ' Without downloading, the trailer tag holds the .flv extension, a
                                ' pipe, then the link.
                                oMediaLibrary.AddMediaValue(sMediaNames(x), sTrailerMovieTag, ".flv|" & strLink)
                                oMediaLibrary.AddMediaValue(sMediaNames(x), TRAILER_AVAILABLE, "Yes")
                            Else
                                oMediaLibrary.AddMediaValue(sMediaNames(x), TRAILER_AVAILABLE, "No")
                                oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                            End If
                        End If
                    End If
                Else
                    ' Neither the title nor its alias matched any option.
                    oLogFile.AddEntry(vbTab & vbTab & NOT_FOUND_TEXT)
                End If
            End If
        Next

        ' Finish the program
        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub

    ''' <summary>
    ''' Walks the option elements of movielist one at a time. Returns the value attribute of the
    ''' first option whose text matches movietitle case-insensitively at one of four levels of
    ''' loosening, or Nothing when the list runs out.
    ''' </summary>
    Private Function FindMovie(ByVal movielist As String, ByVal movietitle As String) As String
        Dim sOptionTitle As String

        sMovieTitle = movietitle

        Dim strStart As String = "<option"
        Dim sOption As Object = GetSubString(movielist, strStart, "</option")

        ' GetSubString returning "N/A" means no further option, which ends the loop.
        Do Until sOption = "N/A"

            ' Get the Link
            Dim strLink As String = GetSubString(sOption, "value=""", """")
            If strLink <> "" Then

                ' Option text is whatever follows the quote and angle bracket that close the
                ' opening tag.
                sOptionTitle = GetSubString(sOption, """>", "")
                If sOptionTitle.ToLower = movietitle.ToLower Then

                    ' *******************
                    ' Return link
                    Return strLink
                End If

                ' Each step cuts both titles before a separator and compares again. For example,
                ' "Foo - Bar" and "Foo - Baz" differ at first, but both become "Foo" here and
                ' match. A separator at position 0 is not cut, because IndexOf must be above 0.
                If sOptionTitle.IndexOf(" -") > 0 Then
                    sOptionTitle = GetSubString(sOptionTitle, "", " -")
                End If
                ' movietitle is ByVal, so cutting it leaves the caller's value unchanged. The cut
                ' still stays in place for every later option in this loop.
                If movietitle.IndexOf(" -") > 0 Then
                    movietitle = GetSubString(movietitle, "", " -")
                End If
                If sOptionTitle.ToLower = movietitle.ToLower Then

                    ' *******************
                    ' Return link
                    Return strLink
                End If

                ' Catches a dash with no space before it, such as "Foo- Bar", which the previous
                ' step left whole.
                If sOptionTitle.IndexOf("- ") > 0 Then
                    sOptionTitle = GetSubString(sOptionTitle, "", "- ")
                End If
                If movietitle.IndexOf("- ") > 0 Then
                    movietitle = GetSubString(movietitle, "", "- ")
                End If
                If sOptionTitle.ToLower = movietitle.ToLower Then

                    ' *******************
                    ' Return link
                    Return strLink
                End If

                ' Drops a parenthesised tail, so "Foo (3D)" and "Foo" match.
                If sOptionTitle.IndexOf(" (") > 0 Then
                    sOptionTitle = GetSubString(sOptionTitle, "", " (")
                End If
                If movietitle.IndexOf(" (") > 0 Then
                    movietitle = GetSubString(movietitle, "", " (")
                End If
                If sOptionTitle.ToLower = movietitle.ToLower Then

                    ' *******************
                    ' Return link
                    Return strLink
                End If
            End If

            ' Moves past the current option so the next search starts after it.
            movielist = GetSubString(movielist, "</option", "")
            sOption = GetSubString(movielist, strStart, "</option")
        Loop

    End Function

    ''' <summary>
    ''' Lowercases the saved page and keeps everything before the anchor whose text equals
    ''' fixedtitle. GetSubStringLastFirst then cuts that text at its last quote to leave the link,
    ''' which gets a fixed site root in front. "N/A" is returned unchanged, and a found link comes
    ''' back lowercased.
    ''' </summary>
    Private Function GetNextLink(ByVal filepath As String, ByVal fixedtitle As String) As String
        Dim fullString As Object = ReadTextFile(filepath)
        fullString = LCase(fullString)
        fullString = GetSubString(fullString, "", """>" & LCase(fixedtitle) & "</a>")
        fullString = GetSubStringLastFirst(fullString, """", "")
        If fullString <> "N/A" Then
            fullString = "http://www.movie-list.com" & fullString
        End If
        Return fullString
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Removes every daily listing file, not just today's, and then any -sf.tmp files.
        DeleteFileSpec(sTempFolderPath & SF_TEMP_NAME & "*" & SF_TEMP_EXT)

        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)
    End Sub
End Class

Option Explicit On

''' A class that implements getting the movie information from the IMDB movie website

Public Class IMDB
    Implements IDisposable

    'A flag for turning on or off debugging code
    Private Const DEBUG_ON As Boolean = False

    '------------------------------------------------------------------
    'Constants that store media or media related source labels, tags and such.
    '------------------------------------------------------------------
    'This source's label
    Private Const SOURCE_LABEL As String = "[IMDB]"
    ''' <summary>
    ''' Dispose deletes every file in the temp folder that ends with this suffix.
    ''' </summary>
    Private Const TEMP_FILE_EXT1 As String = "-imdb1.tmp" 'GetMovieData

    '------------------------------------------------------------------
    'These Media tags are populated by this class
    '------------------------------------------------------------------
    Private Const DIRECTOR As String = "Director"
    Private Const GENRE As String = "Genre"
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const USER_REVIEW As String = "ImdbUserReview"
    Private Const STARRING As String = "Actors"
    Private Const DURATION As String = "Runtime"
    Private Const RATING As String = "Rating"
    Private Const SearchResultsText As String = ">IMDb Search</"

    '------------------------------------------------------------------
    'Object level variables
    '------------------------------------------------------------------
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    Private sTempFolderPath As String
    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    Private sIMDBTag As String

    ''' <summary>
    ''' The whole download pass runs here, so creating an instance fetches data for every alias.
    ''' Call Dispose afterwards to remove the cached pages.
    ''' </summary>
    Public Sub New( _
        ByRef newMediaLibrary As MediaLibrary, _
        ByVal IMDBTag As String, _
        ByRef newLogFile As LogFile, _
        ByVal PosterImageTag As String, _
        ByVal PosterFolderPath As String, _
        ByVal TempFolderPath As String _
        )
        '------------------------------------------------------------------
        'This class' constructor. It sets up this class and populates
        'the Media Library with info from this source.
        '------------------------------------------------------------------

        'Make existing Media Library and Log File available.
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        'Make passed in data avaibale to other modules.
        sIMDBTag = IMDBTag
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath

        'Add this classes Media tags to the existing Media Library
        oMediaLibrary.AddMediaTag(DIRECTOR)
        oMediaLibrary.AddMediaTag(GENRE)
        oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
        oMediaLibrary.AddMediaTag(USER_REVIEW)
        oMediaLibrary.AddMediaTag(STARRING)
        oMediaLibrary.AddMediaTag(DURATION)
        oMediaLibrary.AddMediaTag(RATING)
        oMediaLibrary.AddMediaTag(sPosterImageTag)

        '------------------------------------------------------------------
        'Perform the actions required to get all movie information.
        '------------------------------------------------------------------
        Dim i, aliases

        'Get movie information from the IMDB.
        oLogFile.AddEntry("[IMDB] Getting movie details ...")
        aliases = oMediaLibrary.GetUniqueMediaAliases(False)
        For i = 0 To Common.UpBound(aliases, 1)
            oLogFile.AddEntry(vbTab & """" & aliases(i) & """")
            GetMovieData(aliases(i))
        Next
        oLogFile.AddEntry("[IMDB] Completed.")
        oLogFile.AddEntry("")

    End Sub

    Private Sub GetMovieData(ByVal movietitle As String)
        '------------------------------------------------------------------
        'This procedure retrieves the movie infomation.
        'First we need to find what link that match the movie was chosen
        'and select it. This may require cleanup of the movie title some.

        'Next we go to the page with all of the movie information and read it.
        '------------------------------------------------------------------
        'Create the file path where we'll store downloaded web pages.
        'Use the movie title to save a new file each time.
        Dim filepath, fixedtitle
        Dim moviedatalink As String
        moviedatalink = oMediaLibrary.GetMediaValue(movietitle, sIMDBTag)

        'Get the web page show the matching movie titles
        If moviedatalink = "" Or moviedatalink.Length > 10 Then
            ' Don't have IMDB link for this movie
            ' Initial creation of the search string
            fixedtitle = movietitle

            ' Each of these suffixes is exactly 5 characters, the length cut off here.
            If fixedtitle.EndsWith(" (OV)") Or fixedtitle.EndsWith(" (NL)") Or fixedtitle.EndsWith(" (BE)") Then
                fixedtitle = fixedtitle.Substring(0, fixedtitle.Length - 5).Trim
            End If


            'Fix a awkward movies with "..., The" converting to "The ..."
            If InStr(StrReverse(fixedtitle), StrReverse(", The")) = 1 Then
                fixedtitle = StrReverse(fixedtitle)
                fixedtitle = GetSubString(fixedtitle, StrReverse(", The"), "")
                fixedtitle = "The " & StrReverse(fixedtitle)
            End If

            'Fix a awkward movies with "..., A" converting to "A ..."
            If InStr(StrReverse(fixedtitle), StrReverse(", A")) = 1 Then
                fixedtitle = StrReverse(fixedtitle)
                fixedtitle = GetSubString(fixedtitle, StrReverse(", A"), "")
                fixedtitle = "A " & StrReverse(fixedtitle)
            End If

            ' The > 1 test skips a match only at the very start, but Replace then lowers every
            ' occurrence.
            If InStr(fixedtitle, " Of ") > 1 Then
                fixedtitle = Replace(fixedtitle, " Of ", " of ")
            End If

            If InStr(fixedtitle, " And ") > 1 Then
                fixedtitle = Replace(fixedtitle, " And ", " and ")
            End If

            ' The cache file is named from the original title, not the fixed one. It first holds
            ' the search page and is then overwritten by the movie page. An existing file skips
            ' all downloading until Dispose removes it.
            filepath = sTempFolderPath & CleanUpFileName(movietitle) & TEMP_FILE_EXT1
            If Not FileExists(filepath) Then
                'Get the IMDB pages with the movie listings.
                SaveWebPageToFile(filepath, "http://www.imdb.com/find?tt=on;nm=on;mx=20;q=" & CleanUpURL(fixedtitle, False), True)

                'find the link for the correct movie page
                moviedatalink = CStr(GetNextLink(filepath, fixedtitle))

                ' On "N/A" the file keeps the search page, and GetActualMovieData then skips it
                ' because it still contains SearchResultsText.
                If moviedatalink <> "N/A" Then
                    SaveWebPageToFile(filepath, moviedatalink, True)
                End If
            End If
        Else
            'Have IMDB link for this movie, no need to search IMDB
            filepath = sTempFolderPath & Common.CleanUpFileName(movietitle) & TEMP_FILE_EXT1
            If Not FileExists(filepath) Then
                SaveWebPageToFile(filepath, "http://www.imdb.com/title/" & moviedatalink, True)
            End If
        End If

        'Get the actual movie information from that link.
        GetActualMovieData(filepath, movietitle)

    End Sub

    ''' <summary>
    ''' Returns an absolute movie page address, or "N/A" when nothing matches. Each pass runs only
    ''' while datalink is still "N/A". Changes to the title after the colon pass carry into later
    ''' passes, so reordering them changes which spellings are tried.
    ''' </summary>
    Public Function GetNextLink(ByVal filepath As String, ByVal fixedtitle As String)
        'The next link is the movie's web page address, find it
        Dim datalink, fileinfo

        'Read the file that has the links to the movies in it.
        fileinfo = ReadTextFile(filepath)

        'First take out any extra junk like carriage returns and
        'linefeeds in the file
        fileinfo = Replace(fileinfo, Chr(13), "")
        fileinfo = Replace(fileinfo, Chr(10), "")

        'Then, remove any escape characters like "&#38;" and "&#233;"
        fileinfo = Replace(fileinfo, "&#38;", "and")

        ' A page without the search heading yields "N/A" and no link is extracted.
        If InStr(fileinfo, SearchResultsText) > 0 Then
            'First find the area that holds the links to the movies (popular titles)
            Dim originaltitle As String
            Dim tmpstr As String
            ' Headings are tried in the order popular, exact, then partial. Only the first one
            ' found narrows fileinfo.
            tmpstr = "<b>Popular Titles</b>"
            If InStr(fileinfo, tmpstr) > 0 Then
                fileinfo = GetSubString(fileinfo, tmpstr, "")
            Else
                tmpstr = "<b>Titles (Exact Matches)</b>"
                If InStr(fileinfo, tmpstr) > 0 Then
                    fileinfo = GetSubString(fileinfo, tmpstr, "")
                Else
                    tmpstr = "<b>Titles (Partial Matches)</b>"
                    If InStr(fileinfo, tmpstr) > 0 Then
                        fileinfo = GetSubString(fileinfo, tmpstr, "")
                    End If
                End If
            End If

            'Next, find the link to the movie page.
            'First Pass: Look for the exact movie title
            datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
            originaltitle = fixedtitle

            If datalink = "N/A" Then
                'Not found. Try repacing colon (:) with " in " keyword.
                'e.g. "Witness: The W5 Redacted Interviews" become "Witness in The W5 Redacted Interviews"
                fixedtitle = Replace(fixedtitle, ": ", " in ")
                datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
            End If
            ' Only the colon substitution is undone; later changes to fixedtitle persist.
            fixedtitle = originaltitle

            'Not Found, Try Last Pass
            If datalink = "N/A" Then
                'If movie title ends with " 2", change to "II" and search again
                'e.g. Evolution 2
                'Special case is for movie title ending with 2
                Dim sequelsuffix As String
                sequelsuffix = " 2"
                If Right(fixedtitle, 2) = sequelsuffix Then
                    fixedtitle = GetSubStringFirstLast(fixedtitle, "", sequelsuffix) & " II"
                    datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
                End If
            End If

            If datalink = "N/A" Then
                'Not found. Try replacing some typical delimiters with Space
                'e.g. Obsessed: A Passion That Turned Deadly becomes Obsesed A Passion That Turned Deadly
                'Catch Hollywood.Blockbuster.saga (
                fixedtitle = Replace(fixedtitle, ":", " ")
                fixedtitle = Replace(fixedtitle, "-", " ")
                fixedtitle = Replace(fixedtitle, ".", " ")
                ' Each Replace halves a run of spaces (rounding up), so two passes collapse runs
                ' of up to 4 spaces into one, e.g. 4 to 2 to 1.
                fixedtitle = Replace(fixedtitle, "  ", " ")
                fixedtitle = Replace(fixedtitle, "  ", " ")
                fileinfo = Replace(fileinfo, ":", " ")
                fileinfo = Replace(fileinfo, "-", " ")
                fileinfo = Replace(fileinfo, ".", " ")
                fileinfo = Replace(fileinfo, "  ", " ")
                fileinfo = Replace(fileinfo, "  ", " ")
                datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
            End If

            If datalink = "N/A" Then
                'Not found. Try all in lower case as IMDB web pages change
                fixedtitle = LCase(fixedtitle)
                ' From here on both sides are lower case, so the "the " checks below match
                ' capitalised titles too.
                fileinfo = LCase(fileinfo)
                datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
            End If

            'Perhaps the title starts with "The ", if so, get rid of it and search again.
            'e.g. The Bourne Supremacy
            If datalink = "N/A" Then
                tmpstr = "the "
                If InStr(fixedtitle, tmpstr) = 1 Then
                    fixedtitle = GetSubString(fixedtitle, tmpstr, "")
                    datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
                End If
            End If

            'Perhaps the title starts with "der ", if so, get rid of it and search again.
            If datalink = "N/A" Then
                tmpstr = "der "
                If InStr(fixedtitle, tmpstr, CompareMethod.Text) = 1 Then
                    fixedtitle = GetSubString(fixedtitle, tmpstr, "")
                    datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
                End If
            End If

            'Perhaps it's something like "Taken: Step by Step" in Taken (2002). Look for links in different format
            'e.g. aka <em>"Taken"</em> - 2002
            If datalink = "N/A" Then
                ' Here datalink ends at the alternate-title text, and the last href before it
                ' belongs to that result.
                tmpstr = "aka <em>""" & fixedtitle
                datalink = GetSubString(fileinfo, "", tmpstr)
            End If

            'Is it in the format "Category 7: The End of the World" that IMDB listed as
            '"Category 7 and the End of the World"?
            If datalink = "N/A" Then
                tmpstr = " and "
                If InStr(fixedtitle, tmpstr) > 0 Then
                    fixedtitle = Replace(fixedtitle, tmpstr, " & ")
                    datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
                End If
            End If

            'The sixth sense prefixed by "the " in eyelights.sri
            If datalink = "N/A" Then
                tmpstr = "the "
                If InStr(fixedtitle, tmpstr) <> 1 Then
                    fixedtitle = tmpstr & fixedtitle
                    datalink = GetSubString(fileinfo, "", """>" & fixedtitle)
                End If
            End If

            If datalink <> "N/A" Then
                tmpstr = "<a href="""
                datalink = Mid(fileinfo, InStrRev(datalink, tmpstr, -1, CompareMethod.Binary) + Len(tmpstr), Len(datalink)) & """"
                datalink = GetSubString(datalink, "", """")
                datalink = "http://www.imdb.com" & datalink
            Else
                datalink = "N/A"
            End If
        Else
            datalink = "N/A"
        End If

        Return datalink

    End Function

    ''' <summary>
    ''' Every field is filled only while it is still empty, so values already in the library are
    ''' never overwritten.
    ''' </summary>
    Public Sub GetActualMovieData(ByVal filepath As String, ByVal movietitle As String)
        '------------------------------------------------------------------
        'Perform the actions required to get all movie information.
        '------------------------------------------------------------------

        Dim IMDBInfo
        Dim TempString As String

        'Read the file that has the links to the movies in it.
        IMDBInfo = ReadTextFile(filepath)

        'First take out any extra junk like carriage returns and linefeeds in the file
        IMDBInfo = Replace(IMDBInfo, Chr(13), "")
        IMDBInfo = Replace(IMDBInfo, Chr(10), "")

        'Not all file entries can be found, so check for <title>IMDb Search</title>
        If InStr(IMDBInfo, SearchResultsText) = 0 Then
            'insert the correct base URL for movie poster pictures 
            'because IMDB web pages have been changed
            'The folder path might be changed as IMDB is re-organising its web server
            'http://pic.imdb.com/pics/heat_75x_1.jpg
            If oMediaLibrary.GetMediaValue(movietitle, sPosterImageTag) = "" Then 'This field can only have 1 entry.

                ' Check if poster exists in Poster folder set up in MPTV-Setting
                If Common.FileExists(sPosterFolderPath & Common.CleanUpFileName(movietitle) & ".jpg") Then
                    ' A local poster named after the cleaned title wins over the downloaded
                    ' address.
                    oMediaLibrary.AddMediaValue(movietitle, sPosterImageTag, sPosterFolderPath & Common.CleanUpFileName(movietitle) & ".jpg")
                Else
                    'The folder path might be changed as IMDB is re-organising its web server
                    'http://pic.imdb.com/pics/heat_75x_1.jpg
                    TempString = "" & IMDBInfo 'Convert to string type
                    If TempString.IndexOf("intl/en/title_noposter.gif") < 0 Then
                        TempString = GetSubString(TempString, "src=""http://ia.media-imdb.com/", """")
                        If TempString <> "N/A" Then
                            ' Everything after "@@" is dropped and ".jpg" added back. For example,
                            ' "images/M/abc@@._V1_SX100.jpg" gives "images/M/abc@@.jpg". A name
                            ' without "@@" is kept as it is.
                            If InStr(TempString, "@@") > 0 Then TempString = GetSubString(TempString, "", "@@") & "@@.jpg"
                            TempString = "http://ia.media-imdb.com/" & TempString 'Add "_SX104_SY75_SS25" to resize
                            oMediaLibrary.AddMediaValue(movietitle, sPosterImageTag, TempString)
                        End If
                    End If
                End If
            End If

            '------------------------------------------------------------------
            'Director
            If oMediaLibrary.GetMediaValue(movietitle, DIRECTOR) = "" Then ' IMDB website had "Director" pages instead of "Directors"
                'Find the information we need and ignore everything else (name only, not biography)
                TempString = IMDBInfo
                'Sometimes it says "Director:" or "Directors:" so handle anything after the "."
                TempString = GetSubString(TempString, "Director:</h5>", "</div>")
                If TempString <> "N/A" Then
                    '<a href="/Name?0662004/">John Sturges</a> <br/>
                    'Replace a comma wit a comma and a space.
                    TempString = StripAnyHTML(TempString)
                    TempString = CleanUpHtmlText(TempString)
                    ' The second Replace undoes the double space created where a comma already had
                    ' one, e.g. "A,B, C" goes to "A, B,  C" and then "A, B, C".
                    TempString = Replace(Replace(TempString, ",", ", "), ",  ", ", ")
                    oMediaLibrary.AddMediaValue(movietitle, DIRECTOR, Trim(TempString))
                Else
                    'Find the information we need and ignore everything else (name only, not biography)
                    TempString = IMDBInfo
                    'Sometimes it says "Director:" or "Directors:" so handle anything after the "."
                    TempString = GetSubString(TempString, "Directors:</h5>", "</div>")
                    If TempString <> "N/A" Then
                        '<a href="/Name?0662004/">John Sturges</a> <br/>
                        TempString = Replace(TempString, "<br/>", ",")
                        TempString = StripAnyHTML(TempString)
                        TempString = CleanUpHtmlText(TempString)
                        If TempString.EndsWith(",") Then
                            TempString = TempString.Substring(0, TempString.Length - 1)
                        End If
                        oMediaLibrary.AddMediaValue(movietitle, DIRECTOR, Trim(TempString))
                    End If
                End If
            End If

            '------------------------------------------------------------------
            'Genre
            If oMediaLibrary.GetMediaValue(movietitle, GENRE) = "" Then
                'Find the information we need and ignore everything else
                TempString = IMDBInfo
                TempString = GetSubString(TempString, "Genre:</h5>", "</div>")
                If TempString <> "N/A" Then
                    TempString = StripAnyHTML(TempString)
                    'e.g. change from "Drama / Mystery / War) (more) " to "Drama, Mystery, War) (more) "
                    'e.g. Crime, Mystery / Thriller
                    TempString = Trim(TempString)
                    TempString = Replace(TempString, " / ", ", ")
                    ' A trailing " more" link label is removed from the genre list.
                    If Right(TempString, Len(" more")) = " more" Then
                        TempString = GetSubStringFirstLast(TempString, "", " more")
                    End If
                    oMediaLibrary.AddMediaValue(movietitle, GENRE, TempString)
                End If
            End If

            '------------------------------------------------------------------
            'Plot Summary
            If oMediaLibrary.GetMediaValue(movietitle, PLOT_OUTLINE) = "" Then
                'Find the information we need and ignore everything else
                TempString = IMDBInfo
                TempString = GetSubString(TempString, "Plot:</h5>", "<a ")
                If TempString <> "N/A" Then
                    TempString = StripAnyHTML(TempString)
                    TempString = Trim(TempString)
                    ' A trailing " |" separator is removed from the plot text.
                    If Right(TempString, Len(" |")) = " |" Then
                        TempString = GetSubStringFirstLast(TempString, "", " |")
                    End If
                    oMediaLibrary.AddMediaValue(movietitle, PLOT_OUTLINE, TempString)
                End If
            End If

            '------------------------------------------------------------------
            'User Review
            If oMediaLibrary.GetMediaValue(movietitle, USER_REVIEW) = "" Then
                'Find the information we need and ignore everything else
                TempString = IMDBInfo
                ' Appending "</b>" restores the end tag the first cut removed, so the "/10</b>"
                ' search can match.
                TempString = GetSubString(TempString, "User Rating:</h5>", "</b>") & "</b>"
                ' Pages whose rating block contains "awaiting" get no rating.
                If InStr(TempString, "awaiting") = 0 Then
                    TempString = GetSubString(TempString, "<b>", "/10</b>")
                    If TempString <> "N/A" Then
                        ' e.g. "7.8" is stored as "7.8/10".
                        TempString = TempString & "/10"
                        oMediaLibrary.AddMediaValue(movietitle, USER_REVIEW, TempString)
                    End If
                End If
            End If


            '------------------------------------------------------------------
            'Starring (Actors) -
            If oMediaLibrary.GetMediaValue(movietitle, STARRING) = "" Then
                'Find the information we need.
                TempString = IMDBInfo
                TempString = GetSubString(TempString, "(Cast overview, first billed only)", "</form></div>")
                'Now strip leading and trailing crap.
                If TempString <> "N/A" Then
                    'replace a comma wit a comma and a space.
                    'Remove anything in a rowspan between two <tr></tr></tr>
                    Dim castseparator As String = " ... "
                    ' Each pass replaces one " ... role</tr>" stretch with ", ", leaving the actor
                    ' names separated by commas.
                    ' A separator with no row end after it ends the loop. GetSubString finds the
                    ' row end ignoring letter case, so Replace ignores it too.
                    While InStr(TempString, castseparator) > 0
                        If GetSubString(TempString, castseparator, "</tr>") = "N/A" Then Exit While
                        TempString = Replace(TempString, castseparator & GetSubString(TempString, castseparator, "</tr>") & "</tr>", ", ", 1, -1, CompareMethod.Text)
                    End While

                    'If it's in static IMDB format, all the cast is on the single page.
                    If TempString <> "N/A" Then
                        'Strip and clean up the string
                        TempString = StripAnyHTML(TempString)
                        TempString = CleanUpHtmlText(TempString)
                        TempString = Trim(TempString)
                        ' Everything from ", more" onward is dropped.
                        If InStr(TempString, ", more") > 0 Then
                            TempString = GetSubString(TempString, "", ", more")
                        End If
                        TempString = Replace(Replace(TempString, ",", ", "), ",  ", ", ")

                        oMediaLibrary.AddMediaValue(movietitle, STARRING, TempString)
                    End If
                End If
            End If


            '------------------------------------------------------------------
            'Duration (runtime) - if the movie is long or short
            If oMediaLibrary.GetMediaValue(movietitle, DURATION) = "" Then
                TempString = IMDBInfo
                'Find the information we need and ignore everything else
                TempString = GetSubString(TempString, "Runtime:</h5>", "</div>")
                'Strip and clean up the string

                If TempString <> "N/A" Then
                    TempString = StripAnyHTML(TempString)
                    ' The USA runtime is preferred, otherwise the text after the first colon. Text
                    ' from " / " on is then cut, e.g. "Germany:120 min / USA:118 min" gives "118
                    ' min".
                    If InStr(TempString, "USA:") > 0 Then
                        TempString = GetSubString(TempString, "USA:", "")
                    ElseIf InStr(TempString, ":") > 0 Then
                        TempString = GetSubString(TempString, ":", "")
                    End If

                    'This format used to have a slash after the movie's running time
                    If InStr(TempString, " / ") > 0 Then
                        TempString = GetSubString(TempString, "", " / ")
                    End If

                    oMediaLibrary.AddMediaValue(movietitle, DURATION, Trim(TempString))
                End If
            End If

            '------------------------------------------------------------------
            'Rating
            If oMediaLibrary.GetMediaValue(movietitle, RATING) = "" Then
                TempString = IMDBInfo
                'Find the information we need and ignore everything else
                TempString = GetSubString(TempString, ">MPAA</a>:</h5>", "</div>")
                'e.g. "Rated <a href="/mpaa">PG</a>"
                TempString = GetSubString(TempString, "Rated ", "")
                'e.g. "GB:15</a>"
                TempString = GetSubString(TempString, "", " ")
                If TempString <> "N/A" Then
                    oMediaLibrary.AddMediaValue(movietitle, RATING, Trim(TempString))
                End If
            End If

        End If 'Is movie found on IMDB website?
    End Sub

    ''' <summary>
    ''' The pages cached by GetMovieData are reused across titles only until this runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        'Delete temp files
        Common.DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT1)
    End Sub

End Class

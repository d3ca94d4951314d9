' Fills a media library with details and artwork from the themoviedb.org 2.0 XML API, and does all
' of this inside the constructor. For each unique media alias, the constructor passes the name and
' its stored release date to GetMovieData. GetMovieData normalises the title, searches by it, and
' picks the first returned movie whose title passes CheckTitle and whose release year agrees. The
' chosen node goes to GetActualMovieData, which saves poster and backdrop images and uses the
' movie id to fetch plot, rating, release and runtime. Values are written only into library tags
' that are still empty, and every web call goes through getXML, which yields Nothing on failure.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Globalization

Public Class TMDB
    Implements IDisposable

#Region "Consts"
    Private Const DEBUG_ON As Boolean = False
    Private Const SOURCE_LABEL As String = "[TMDB]"

    ''' <summary>
    ''' Library tag names that the extra-details lookup fills and later reads back to decide whether
    ''' a value is still missing.
    ''' </summary>
    Private Const PLOT_OUTLINE As String = "PlotSummary"
    Private Const USER_REVIEW As String = "ImdbUserReview"
    Private Const RELEASE_DATE As String = "ReleaseDate"
    Private Const DURATION As String = "Runtime"
#End Region

#Region "Local Variables"
    ''' <summary>
    ''' Both references are held for the life of the object, because the lookup methods write tags
    ''' and log entries through them long after the constructor starts the run.
    ''' </summary>
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    Private bDownloadExtraDetails As Boolean
    Private bDownloadFanArt As Boolean

    Private sPosterImageTag As String
    Private sPosterFolderPath As String
    Private sBackDropTag As String
    Private sBackDropPath As String
    Private sPreferEnglishPosters As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Construction runs the whole scan, so the library must already hold its media aliases when
    ''' this is called. The two download flags arrive as strings and must convert to Boolean, such
    ''' as "True" or "False".
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal PosterImageTag As String, ByVal PosterFolderPath As String, ByVal BackDropTag As String, ByVal BackDropPath As String, ByVal DownloadExtraDetails As String, ByVal DownloadFanArt As String)

        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile

        bDownloadExtraDetails = DownloadExtraDetails
        bDownloadFanArt = DownloadFanArt

        sBackDropTag = BackDropTag
        sBackDropPath = BackDropPath
        sPosterImageTag = PosterImageTag
        sPosterFolderPath = PosterFolderPath

        ' Tags are registered before the loop below, so every AddMediaValue call made during the
        ' lookups targets a tag the library already knows.
        If bDownloadExtraDetails Then
            oMediaLibrary.AddMediaTag(PLOT_OUTLINE)
            oMediaLibrary.AddMediaTag(USER_REVIEW)
            oMediaLibrary.AddMediaTag(RELEASE_DATE)
            oMediaLibrary.AddMediaTag(DURATION)
        End If
        If bDownloadFanArt Then
            oMediaLibrary.AddMediaTag(sPosterImageTag)
            oMediaLibrary.AddMediaTag(sBackDropTag)
        End If

        oLogFile.AddEntry(SOURCE_LABEL + " Getting movie fanart and details ...")

        ' An alias's stored release date, which may be empty, is what lets the search tell apart
        ' films that share a title.
        Dim aliasindex
        Dim mediaaliases As Object = oMediaLibrary.GetUniqueMediaAliases(False)
        For aliasindex = 0 To UpBound(mediaaliases, 1)
            oLogFile.AddEntry(vbTab & """" & mediaaliases(aliasindex) & """")
            ' The raw alias is passed through unchanged; GetMovieData cleans a copy for searching
            ' but keeps this name as the library key and for title comparison.
            GetMovieData(mediaaliases(aliasindex), oMediaLibrary.GetMediaValue(mediaaliases(aliasindex), RELEASE_DATE))
        Next

        oLogFile.AddEntry(SOURCE_LABEL + " Completed.")
        oLogFile.AddEntry("")

    End Sub

#End Region

#Region "Private Methods - [TMDB]"

    ''' <summary>
    ''' Search rules use a cleaned copy of the title, while st_title itself stays the key for the
    ''' library and the CheckTitle comparison. A match is recorded as the node's position and
    ''' resolved again after the loop.
    ''' </summary>
    Private Sub GetMovieData(ByVal st_title As String, ByVal st_release As String)

        ' Clean the "Movie Title"
        Dim movie_title As String = st_title
        ' remove name attributes that [TMDB] does not like, e.g., (OV)
        If movie_title.EndsWith(" (OV)") Or movie_title.EndsWith(" (NL)") Or movie_title.EndsWith(" (BE)") Then
            ' Five characters are exactly the space and the three-character tag, so "Heat (OV)"
            ' becomes "Heat".
            movie_title = movie_title.Substring(0, movie_title.Length - 5).Trim
        End If

        If movie_title.EndsWith(" 3D") Or movie_title.EndsWith(" 3-D") Then
            ' Three characters remove " 3D" whole; for " 3-D" they leave a trailing space, which
            ' Trim drops, so "Up 3-D" and "Up 3D" both become "Up".
            movie_title = movie_title.Substring(0, movie_title.Length - 3).Trim
        End If

        ' move a trailing article to the front to assist with search (e.g. Matrix, The -> The Matrix)
        Dim sArticle
        sArticle = ", The"
        ' Reversing both strings turns "ends with" into "starts at position 1", matched
        ' case-insensitively. For example, "Matrix, The" reverses to "ehT ,xirtaM", which begins
        ' with "ehT ,".
        If Not InStr(StrReverse(movie_title), StrReverse(sArticle), CompareMethod.Text) <> 1 Then
            movie_title = StrReverse(movie_title)
            movie_title = GetSubString(movie_title, StrReverse(sArticle), "")
            movie_title = "The " + StrReverse(movie_title)
        End If
        sArticle = ", A"
        If Not InStr(StrReverse(movie_title), StrReverse(sArticle), CompareMethod.Text) <> 1 Then
            movie_title = StrReverse(movie_title)
            movie_title = GetSubString(movie_title, StrReverse(sArticle), "")
            movie_title = "A " + StrReverse(movie_title)
        End If
        sArticle = ", Der"
        If Not InStr(StrReverse(movie_title), StrReverse(sArticle), CompareMethod.Text) <> 1 Then
            movie_title = StrReverse(movie_title)
            movie_title = GetSubString(movie_title, StrReverse(sArticle), "")
            movie_title = "Der " + StrReverse(movie_title)
        End If

        ' check for episodes that end with i, ii, iii, iv, etc.
        Dim Numerals() As String = {"i", "ii", "iii", "iv", "v", "vi", "vii", "viii", "ix", "x"}
        ' A space at index 0 or no space at all leaves the title alone, so a one-word title is
        ' never cut to nothing.
        If movie_title.LastIndexOf(" ") > 0 Then
            Dim nIndex As Integer = movie_title.LastIndexOf(" ")
            Dim sLastPart As String = movie_title.Substring(nIndex + 1, movie_title.Length - (nIndex + 1))
            ' A trailing number or lower-cased numeral from the list is dropped for the search,
            ' e.g. "Rocky II" searches as "Rocky"; CheckTitle later compares the full names.
            If IsNumeric(sLastPart) OrElse Array.IndexOf(Numerals, sLastPart.ToLower) >= 0 Then
                movie_title = movie_title.Substring(0, nIndex)
            End If
        End If

        ' -1 means no match; any value of 0 or more is the position of the matching movie node in
        ' the result list.
        Dim NumberOfMovies As Integer = -1
        Dim CurrentMovieNumber As Integer = 0
        Dim st_year As String

        If st_release.EndsWith("(wide)") Then
            ' Seven characters cover "(wide)" plus the space before it.
            st_release = st_release.Substring(0, st_release.Length - 7).Trim
        End If

        st_year = ""
        ' A parseable date gives its year; otherwise, the last four characters are used if they
        ' are numeric, e.g. a non-date value ending in "2009" gives "2009".
        If st_release <> "" AndAlso IsDate(st_release) Then
            st_year = DateTime.Parse(st_release).Year
        End If
        If (st_release.Length >= 4) AndAlso (st_year = "") AndAlso (IsNumeric(st_release.Substring(st_release.Length - 4, 4))) Then
            st_year = st_release.Substring(st_release.Length - 4, 4)
        End If

        Dim url As String = "http://api.themoviedb.org/2.0/Movie.search?api_key=YOUR_API_KEY" & "&title=" & CleanUpURL(movie_title, False)
        Dim xmlResults As XmlDocument = getXML(url)
        If xmlResults IsNot Nothing Then

            ' Candidates are tried in the order the service returns them, and the first one that
            ' matches wins.
            For Each Node As XmlNode In xmlResults.SelectNodes("results/moviematches/movie")
                If Node.SelectSingleNode("title") IsNot Nothing Then
                    Dim st_type As String = "movie"
                    If Node.SelectSingleNode("type") IsNot Nothing Then
                        st_type = Node.SelectSingleNode("type").InnerText
                    End If

                    ' A node without a type element counts as a movie; any other explicit type is
                    ' skipped, but it still advances the position counter.
                    If st_type = "movie" Then

                        Dim st_recv_title As String = Node.SelectSingleNode("title").InnerText
                        Dim st_recv_release As String = ""
                        Dim st_recv_year As String = ""
                        Dim st_cand_year As String = st_year    'The local year for this candidate only
                        ' The returned release is read only when a local year exists. With no
                        ' local year, both years stay empty and candidates are matched on title
                        ' alone.
                        If st_year <> "" AndAlso Node.SelectSingleNode("release") IsNot Nothing Then
                            st_recv_release = Node.SelectSingleNode("release").InnerText
                            If st_recv_release <> "" AndAlso IsDate(st_recv_release) Then
                                st_recv_year = DateTime.Parse(st_recv_release).Year
                            Else
                                ' A candidate whose release is present but not a date is compared
                                ' by title only; later candidates are still checked by year.
                                st_cand_year = ""
                            End If
                        End If

                        ' A local year one above the returned year is accepted, e.g. local 2010
                        ' against returned 2009, for this candidate only.
                        If st_cand_year <> "" AndAlso st_recv_year <> "" AndAlso CInt(st_cand_year - 1) = CInt(st_recv_year) Then
                            st_cand_year = st_recv_year
                        End If

                        ' When a local year is known but the candidate has no release element,
                        ' st_recv_year stays empty and the candidate cannot match.
                        If CheckTitle(st_recv_title, st_title) AndAlso st_cand_year = st_recv_year Then
                            NumberOfMovies = CurrentMovieNumber
                            Exit For
                        End If

                        ' The alternative title gets the same title and year test as the main
                        ' title.
                        If Node.SelectSingleNode("alternative_title") IsNot Nothing Then
                            st_recv_title = Node.SelectSingleNode("alternative_title").InnerText
                            If st_recv_title.ToLower <> "none found." AndAlso CheckTitle(st_recv_title, st_title) AndAlso st_cand_year = st_recv_year Then
                                NumberOfMovies = CurrentMovieNumber
                                Exit For
                            End If
                        End If
                    End If
                End If
                ' Counts every movie node, as the list is indexed by position below.
                CurrentMovieNumber += 1
            Next

            If NumberOfMovies >= 0 Then
                ' Running the same XPath again gives the same node list, so the stored position
                ' picks out the matched movie.
                GetActualMovieData(xmlResults.SelectNodes("results/moviematches/movie")(NumberOfMovies), st_title)
            Else
                oLogFile.AddEntry(vbTab + vbTab + "No titles matches")
            End If
        Else
            oLogFile.AddEntry(vbTab + vbTab + "No movie xml")
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a returned title (title) names the same film as a library name (st_title).
    ''' It tries the plain form first, then a chain of rewrites, returning True at the first form
    ''' that agrees. Moved articles change the library side, while numerals, punctuation and leading
    ''' articles change the returned side.
    ''' </summary>
    Private Function CheckTitle(ByVal title As String, ByVal st_title As String) As Boolean

        ' Comparing in lower case makes every later step case-insensitive, which is why the
        ' article strings here are lower case.
        title = title.Trim.ToLower
        st_title = st_title.Trim.ToLower

        If st_title = title Then
            Return True
        End If

        If st_title.EndsWith(" (ov)") Or st_title.EndsWith(" (nl)") Or st_title.EndsWith(" (be)") Then
            st_title = st_title.Substring(0, st_title.Length - 5).Trim
        End If

        Dim NewTitle As String
        Dim Numerals() As String
        ' move a trailing article to the front (e.g. matrix, the -> the matrix)
        NewTitle = st_title
        Dim sArticle As String = ", the"
        If Not InStr(StrReverse(NewTitle), StrReverse(sArticle), CompareMethod.Text) <> 1 Then
            NewTitle = StrReverse(NewTitle)
            NewTitle = GetSubString(NewTitle, StrReverse(sArticle), "")
            NewTitle = "the " + StrReverse(NewTitle)
        End If
        If title = NewTitle Then Return True
        ' only deal with the Movies that have a Letter followed by a comma at the end ( , A )
        sArticle = ", a"
        If Not InStr(StrReverse(NewTitle), StrReverse(sArticle), CompareMethod.Text) <> 1 Then
            NewTitle = StrReverse(NewTitle)
            NewTitle = GetSubString(NewTitle, StrReverse(sArticle), "")
            NewTitle = "a " + StrReverse(NewTitle)
        End If
        If title = NewTitle Then Return True
        ' only deal with the Movies that have a Letter followed by a comma at the end ( , Der )
        sArticle = ", der"
        If Not InStr(StrReverse(NewTitle), StrReverse(sArticle), CompareMethod.Text) <> 1 Then
            NewTitle = StrReverse(NewTitle)
            NewTitle = GetSubString(NewTitle, StrReverse(sArticle), "")
            NewTitle = "der " + StrReverse(NewTitle)
        End If
        If title = NewTitle Then Return True

        ' From here on, the library side keeps its article-moved form and only the returned title
        ' is rewritten.
        st_title = NewTitle

        ' check for title that end with i, ii, iii, iv, etc.
        NewTitle = title
        Numerals = New String() {"i", "ii", "iii", "iv", "v", "vi", "vii", "viii", "ix", "x"}
        If NewTitle.LastIndexOf(" ") > 0 Then
            Dim nIndex As Integer = NewTitle.LastIndexOf(" ")
            Dim sLastPart As String = NewTitle.Substring(nIndex + 1, NewTitle.Length - (nIndex + 1))
            ' Arabic 1 to 10 become numerals to match library names, e.g. "rocky 2" becomes "rocky
            ' ii".
            If IsNumeric(sLastPart) AndAlso CInt(sLastPart) <= 10 Then
                NewTitle = NewTitle.Substring(0, nIndex) + " " + Numerals(CInt(sLastPart) - 1)
            End If
        End If
        If st_title = NewTitle Then Return True

        ' clean up other punctuation
        NewTitle = Replace(NewTitle, ":", " ")
        NewTitle = Replace(NewTitle, "-", " ")
        NewTitle = Replace(NewTitle, ".", " ")
        ' One pass of replacing double spaces with single ones; runs of three or more spaces may
        ' leave a double space.
        NewTitle = Replace(NewTitle, "  ", " ")
        If st_title = NewTitle Then Return True

        ' check for movie titles that begin with 'The '
        sArticle = "the "
        ' This InStr uses the default binary comparison, which is enough because both strings are
        ' already lower case.
        If InStr(NewTitle, sArticle) = 1 Then
            NewTitle = GetSubString(NewTitle, sArticle, "")
        End If
        If st_title = NewTitle Then Return True

        ' check for movie titles that begin with 'Der '
        sArticle = "der "
        If InStr(NewTitle, sArticle, CompareMethod.Text) = 1 Then
            NewTitle = GetSubString(NewTitle, sArticle, "")
        End If
        If st_title = NewTitle Then Return True

        ' replace ': ' with ' in ' - e.g. Pirates of the Caribbean: Curse of the Black Pearl converts to Pirates of the Caribbean IN Curse of the Black Pearl
        ' NewTitle lost its colons above, so the returned title is used.
        If st_title = Replace(title, ": ", " in ") Then Return True

        ' check for movie titles that contain ' & ' or ' and '
        sArticle = " and "
        ' Only " and " is replaced by " & ", so it helps when the library name uses the ampersand.
        If InStr(NewTitle, sArticle) > 0 Then
            NewTitle = Replace(NewTitle, sArticle, " & ")
        End If
        If st_title = NewTitle Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Saves the first poster sized "mid" or "cover" under the poster folder, named after the
    ''' cleaned title, and returns that path. "N/A" means no suitable node was found and nothing was
    ''' saved.
    ''' </summary>
    Private Function GetPosterPath(ByVal movietitle As String, ByVal Nodes As XmlNodeList) As String
        Dim path = "N/A"
        For Each Node As XmlNode In Nodes
            ' Every node is expected to carry a size attribute; the first qualifying size in
            ' document order wins, whether it is mid or cover.
            If Node IsNot Nothing AndAlso (Node.Attributes("size").Value = "mid" Or Node.Attributes("size").Value = "cover") Then
                path = Me.sPosterFolderPath + CleanUpFileName(movietitle) + ".jpg"
                SaveWebBinaryToFile(path, Node.InnerText)
                Exit For
            End If
        Next
        Return path
    End Function

    ''' <summary>
    ''' Same approach as GetPosterPath, but only the "original" size is accepted and the file goes
    ''' to the backdrop folder.
    ''' </summary>
    Private Function GetBackDropPath(ByVal movietitle As String, ByVal Nodes As XmlNodeList) As String
        Dim path = "N/A"
        For Each Node As XmlNode In Nodes
            If Node IsNot Nothing AndAlso Node.Attributes("size").Value = "original" Then
                path = sBackDropPath + CleanUpFileName(movietitle) + ".jpg"
                SaveWebBinaryToFile(path, Node.InnerText)
                Exit For
            End If
        Next
        Return path
    End Function

    ''' <summary>
    ''' Fills image and detail tags for one library title from a search-result movie node. Each tag
    ''' is handled on its own and skipped if it already has a value.
    ''' </summary>
    Public Sub GetActualMovieData(ByVal Node As XmlNode, ByVal movietitle As String)

        If bDownloadFanArt Then
            Dim mediaitem
            If oMediaLibrary.GetMediaValue(movietitle, sPosterImageTag).Trim = "" Then
                ' An image already on disk under the expected name is linked without downloading,
                ' so reruns don't fetch artwork again.
                If FileExists(sPosterFolderPath + CleanUpFileName(movietitle) + ".jpg") Then
                    oMediaLibrary.AddMediaValue(movietitle, sPosterImageTag, sPosterFolderPath + CleanUpFileName(movietitle) + ".jpg")
                Else
                    mediaitem = GetPosterPath(movietitle, Node.SelectNodes("poster"))
                    ' "N/A" is the sentinel from the path helpers, so the tag stays empty when no
                    ' image size matched.
                    If mediaitem <> "N/A" Then
                        oMediaLibrary.AddMediaValue(movietitle, sPosterImageTag, mediaitem)
                    End If
                End If
            End If

            If oMediaLibrary.GetMediaValue(movietitle, sBackDropTag).Trim = "" Then
                If FileExists(sBackDropPath + CleanUpFileName(movietitle) + ".jpg") Then
                    oMediaLibrary.AddMediaValue(movietitle, sBackDropTag, sBackDropPath + CleanUpFileName(movietitle) + ".jpg")
                Else
                    mediaitem = GetBackDropPath(movietitle, Node.SelectNodes("backdrop"))
                    If mediaitem <> "N/A" Then
                        oMediaLibrary.AddMediaValue(movietitle, sBackDropTag, mediaitem)
                    End If
                End If
            End If
        End If

        ' now for some extra details if required
        If bDownloadExtraDetails Then

            ' the id is used to get the movie information
            If bDownloadExtraDetails AndAlso Node.SelectSingleNode("id") IsNot Nothing Then
                ' The search node gives only the id; a second getInfo request returns the
                ' overview, rating, release and runtime.
                Dim id As String = Node.SelectSingleNode("id").InnerText
                Dim actualmovieXML As XmlDocument
                Dim actualmovieURL As String = "http://api.themoviedb.org/2.0/Movie.getInfo?api_key=YOUR_API_KEY" & "&id=" & id
                actualmovieXML = getXML(actualmovieURL)
                If actualmovieXML IsNot Nothing AndAlso actualmovieXML.SelectSingleNode("results/moviematches/movie") IsNot Nothing Then
                    Dim ActualMovieNode As XmlNode = actualmovieXML.SelectSingleNode("results/moviematches/movie")

                    If oMediaLibrary.GetMediaValue(movietitle, PLOT_OUTLINE).Trim = "" AndAlso ActualMovieNode.SelectSingleNode("short_overview") IsNot Nothing Then
                        oMediaLibrary.AddMediaValue(movietitle, PLOT_OUTLINE, ActualMovieNode.SelectSingleNode("short_overview").InnerText)
                    End If

                    If oMediaLibrary.GetMediaValue(movietitle, USER_REVIEW).Trim = "" AndAlso ActualMovieNode.SelectSingleNode("rating") IsNot Nothing Then
                        Try
                            ' Parsing with en-us makes "7.5" read as seven and a half on any
                            ' system culture. A rating that fails to parse is skipped silently by
                            ' the empty Catch.
                            Dim userreview As Single = Single.Parse(ActualMovieNode.SelectSingleNode("rating").InnerText, New CultureInfo("en-us"))

                            ' Zero or negative ratings are not stored; 7.5 is stored as "7.50"
                            ' through the "#0.00" format.
                            If userreview > 0 Then
                                oMediaLibrary.AddMediaValue(movietitle, USER_REVIEW, Format(userreview, "#0.00"))
                            End If
                        Catch
                        End Try
                    End If

                    If oMediaLibrary.GetMediaValue(movietitle, RELEASE_DATE).Trim = "" AndAlso ActualMovieNode.SelectSingleNode("release") IsNot Nothing Then
                        oMediaLibrary.AddMediaValue(movietitle, RELEASE_DATE, ActualMovieNode.SelectSingleNode("release").InnerText)
                    End If

                    If oMediaLibrary.GetMediaValue(movietitle, DURATION).Trim = "" AndAlso ActualMovieNode.SelectSingleNode("runtime") IsNot Nothing Then
                        oMediaLibrary.AddMediaValue(movietitle, DURATION, ActualMovieNode.SelectSingleNode("runtime").InnerText)
                    End If
                    actualmovieXML = Nothing
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Fetches a URL as text and parses it, returning the document only when its root element is
    ''' "results". Callers treat Nothing as "no data", so failures stop at logging.
    ''' </summary>
    Private Function getXML(ByVal url As String) As XmlDocument
        'Purpose: get XML string from [TMDB] web service
        Dim respXML As String = String.Empty
        Dim TryCount As Integer = 0
        Dim RetryLimit As Integer = 3
        Dim TimeOutMs As Integer = 30
        Dim WaitTimeBetweenRetry As Integer = 5

        ' Loops until a non-empty body is read, for at most three attempts (an empty body counts
        ' too), and no delay is applied between them.
        While respXML = String.Empty And TryCount < RetryLimit
            Try
                TryCount += 1
                Dim sr As StreamReader
                Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
                Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Dim responseStream As Stream = response.GetResponseStream()
                sr = New StreamReader(responseStream, System.Text.Encoding.UTF8, True)
                ' NUL characters are not allowed in XML, so each one becomes a space before
                ' parsing.
                respXML = sr.ReadToEnd().Replace(ChrW(0), " "c)
                responseStream.Close()
                sr.Close()
                response.Close()
            Catch e As WebException
                ' Earlier WebExceptions are swallowed so the loop retries; only the last one is
                ' logged. Other exception types are not caught here and reach the caller.
                If TryCount = RetryLimit Then
                    oLogFile.AddEntry("Error connecting to TMDB web service. Reached retry limit of " & RetryLimit & ". Error: " & e.Message)
                    Return Nothing
                End If
            End Try
        End While

        Try
            Dim xDoc As XmlDocument = New XmlDocument()
            ' A null resolver stops external entities or DTDs referenced in the response from
            ' being fetched while loading.
            xDoc.XmlResolver = Nothing
            ' If all attempts returned an empty body, LoadXml throws an XmlException, which the
            ' handler below logs before Nothing is returned.
            xDoc.LoadXml(respXML)
            ' The root element is taken with or without an XML declaration before it. Any other
            ' root name returns Nothing, which callers treat as no result.
            Dim xRoot As XmlNode = xDoc.DocumentElement
            If xRoot.Name = "results" Then
                Return xDoc
            End If
        Catch ex As XmlException
            oLogFile.AddEntry("Error parsing results from themoviedb.org web service. Error: " & ex.Message)
        End Try
        Return Nothing
    End Function

#End Region

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
#End Region
End Class

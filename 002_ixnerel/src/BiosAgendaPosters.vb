' Fills in a poster image path for each media library title that lacks one, by scraping the
' BiosAgenda film index and film pages and downloading the poster found there. All the work runs
' inside the constructor. It walks the library and calls GetBiosAgendaPoster for each title. That
' function resolves the title to a page link through GetBiosAgendaFilmURL, then pulls the image
' link out of that page. Fetched pages are cached in the temp folder so repeat lookups read from
' disk, and Dispose deletes the cached files by their suffixes. The string "N/A" is the shared
' not-found marker.
Option Explicit On

Public Class BiosAgendaPosters
	Implements IDisposable

    '* CONSTANTS ************************************************************************
    Private Const DEBUG_ON As Boolean = False

    Private Const SOURCE_LABEL As String = "[BiosAgendaPosters]"

    ''' <summary>
    ''' The film index cache is named "filmindex-biosagenda1.tmp", which matches this suffix, so
    ''' Dispose removes it together with the per-film pages that use TEMP_FILE_EXT2.
    ''' </summary>
    Private Const TEMP_FILE_EXT1 As String = "-biosagenda1.tmp"
    Private Const TEMP_FILE_EXT2 As String = "-biosagenda2.tmp"

    ''' <summary>
    ''' Library tag holding an alternative title, used only after the lookup by the library title
    ''' returns "N/A".
    ''' </summary>
    Private Const MOVIEALIAS As String = "alias"

    '* VARIABLES ************************************************************************
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile

    ''' <summary>
    ''' Paths are built by plain concatenation with a file name, so this value needs a trailing
    ''' separator for files to land inside the folder.
    ''' </summary>
    Private sTempFolderPath As String

    Private sPosterFolderPath As String
    Private sTrailerFolderPath As String

    ''' <summary>
    ''' Kept as a string and converted with CBool only at download time, so it must hold a value
    ''' CBool accepts, such as "True" or "False".
    ''' </summary>
    Private sDownloadPosters As String
    Private sDownloadTrailers As String

	Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal TempFolderPath As String, ByVal GetPosters As Boolean, ByVal PosterImageTag As String, ByVal PosterFolderPath As String, ByVal DownloadPosters As String)
        ' Copy data locally
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sDownloadPosters = DownloadPosters

        ' The tag is registered before the loop reads or writes any value under it.
        oMediaLibrary.AddMediaTag(PosterImageTag)

        oLogFile.AddEntry(SOURCE_LABEL & " Start...")

        ' Get all the posters
        Dim vntMovieIndex As Object
        Dim vntPoster As Object
        Dim sMovieAlias As String
        Dim vntMovieList As Object
        Dim sMovieName As String

        vntMovieList = oMediaLibrary.GetMediaNames()

        For vntMovieIndex = 0 To UpBound(vntMovieList, 1)
            sMovieName = CStr(vntMovieList(vntMovieIndex))

            ' "And" evaluates both sides, so the library is queried even when GetPosters is False;
            ' nothing is looked up in that case.
            If GetPosters And (oMediaLibrary.GetMediaValue(sMovieName, PosterImageTag) = "") Then
                'Only get poster if this option is set AND there is no poster already 
                oLogFile.AddEntry(SOURCE_LABEL & vbTab & "Searching for poster on BiosAgenda for """ & sMovieName & """...")

                vntPoster = GetBiosAgendaPoster(sMovieName)

                'If poster not found then try to get the poster using the movie alias
                If vntPoster = "N/A" Then
                    ' The alias fallback first reuses an existing "<alias>.jpg" in the poster
                    ' folder without fetching anything. With an empty alias, vntPoster stays
                    ' "N/A".
                    sMovieAlias = oMediaLibrary.GetMediaValue(sMovieName, MOVIEALIAS)
                    If sMovieAlias <> "" Then
                        'if already have a alias specified check file
                        If FileExists(sPosterFolderPath & CleanUpFileName(sMovieAlias) & ".jpg") Then
                            vntPoster = sPosterFolderPath & CleanUpFileName(sMovieAlias) & ".jpg"
                        Else
                            vntPoster = GetBiosAgendaPoster(sMovieAlias)
                        End If
                    End If
                End If

                If (vntPoster = "N/A") Then
                    'Try "06-05 de film"
                    If InStr(sMovieName, "0605") > 0 Then
                        sMovieAlias = "06-05 de film"
                        vntPoster = GetBiosAgendaPoster(sMovieAlias)
                    End If
                End If

                'Add found info to movie in media library
                If vntPoster <> "N/A" Then
                    oLogFile.AddEntry(SOURCE_LABEL & vbTab & vbTab & "Poster for """ & sMovieName & """ found")
                    ' The stored value is a local file path, either the downloaded poster or the
                    ' reused alias file.
                    oMediaLibrary.AddMediaValue(CStr(vntMovieList(vntMovieIndex)), PosterImageTag, CStr(vntPoster))
                End If
            End If
        Next vntMovieIndex

        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")
    End Sub

    Private Function GetBiosAgendaPoster(ByVal sFilmName As String) As String
        'This function downloads and saves the poster and returns the file name
        GetBiosAgendaPoster = "N/A"

        Dim lngPos As Long

        Dim sMoviefilmURL As String

        Dim sTempFile As String
        Dim sTempWebString As String

        sMoviefilmURL = GetBiosAgendaFilmURL(sFilmName)

        If sMoviefilmURL = "" Then
            oLogFile.AddEntry(SOURCE_LABEL & vbTab & vbTab & "Failed to get movie URL")
        Else
            ' Links taken from the film index are relative, so the site root is prefixed.
            sMoviefilmURL = "http://www.biosagenda.nl/" & sMoviefilmURL
            'Save to disk or read from disk if already done before
            sTempFile = sTempFolderPath & CleanUpFileName(sFilmName) & TEMP_FILE_EXT2
            If Not FileExists(sTempFile) Then
                SaveWebPageToFile(sTempFile, sMoviefilmURL, True)
            End If

            sTempWebString = ReadTextFile(sTempFile)

            ' Find image
            lngPos = InStr(LCase(sTempWebString), "http://www.biosagenda.nl/film_image.php?")

            If lngPos = 0 Then
                oLogFile.AddEntry(SOURCE_LABEL & vbTab & vbTab & "Failed to find posterlink")
            Else
                'cut before link to picture
                sMoviefilmURL = Mid(sTempWebString, CInt(lngPos))

                'get end link
                lngPos = InStr(sMoviefilmURL, """")

                If lngPos = 0 Then
                    oLogFile.AddEntry(SOURCE_LABEL & vbTab & vbTab & "Failed to find end of posterlink")
                Else
                    ' The link ends at the next double quote, which closes the attribute; that
                    ' quote is dropped.
                    sMoviefilmURL = Left(sMoviefilmURL, CInt(lngPos - 1))

                    'save poster image
                    oLogFile.AddEntry(SOURCE_LABEL & vbTab & vbTab & "Downloading poster...")
                    sTempFile = sPosterFolderPath & CleanUpFileName(sFilmName) & ".jpg"
                    If CBool(sDownloadPosters) Then SaveWebBinaryToFile(sTempFile, sMoviefilmURL)

                    If FileExists(sTempFile) Then
                        GetBiosAgendaPoster = sTempFile
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Scans the anchors in the film index form in page order and returns the first link whose text
    ''' matches under the tests below, or "" if none does. Because the first hit wins, an index
    ''' entry "Cars" is returned for the title "Cars 2" by the shorter-prefix test before a later
    ''' exact "Cars 2" entry is reached.
    ''' </summary>
    Private Function GetBiosAgendaFilmURL(ByVal psFilmTitle As String) As String
        Dim sMoviefilmURL As String
        Dim sTempFile As String
        Dim sTempWebString As String
        Dim sTempString As String

        sMoviefilmURL = "http://www.biosagenda.nl/index.php?action=filmindex"
        'Save to disk or read from disk if already done before
        sTempFile = sTempFolderPath & "filmindex-biosagenda1.tmp"
        If Not FileExists(sTempFile) Then
            SaveWebPageToFile(sTempFile, sMoviefilmURL, True)
        End If

        GetBiosAgendaFilmURL = ""

        'extract links from list form
        sTempWebString = ReadTextFile(sTempFile)
        ' Only anchors inside the film index form are considered, so links elsewhere on the page
        ' cannot match.
        sTempWebString = GetSubString(sTempWebString, "<form name=""filmindex""", "</FORM")

        'if ending with " (OV)", so remove
        If psFilmTitle.EndsWith(" (OV)") Then
            ' " (OV)" is five characters, so "Up (OV)" becomes "Up".
            psFilmTitle = psFilmTitle.Substring(0, psFilmTitle.Length - 5).Trim()
        End If

        Do
            'extract film links from comboform and and return url
            sTempString = GetSubString(sTempWebString, "<a", "</a>")
            ' No further anchor is found, so the list is exhausted.
            If sTempString = "N/A" Then Exit Do
            ' Keeps only the text after this anchor's closing tag, so the next pass sees the
            ' following anchor.
            sTempWebString = GetSubString(sTempWebString, "</a>", "")

            Dim sLink As String
            Dim sValue As String
            sLink = GetSubString(sTempString, "href=""", """>")
            sValue = GetSubString(sTempString, ">", "")

            sValue = ConvertHTMLChars(sValue)

            'compare entry from movielist with film website
            'return link, if we have a match
            If sValue = psFilmTitle Then
                GetBiosAgendaFilmURL = sLink
                Exit Do
            ElseIf LCase(sValue) = LCase(psFilmTitle) Then
                GetBiosAgendaFilmURL = sLink
                Exit Do
            ElseIf Len(sValue) < Len(psFilmTitle) AndAlso LCase(sValue) = LCase(Left(psFilmTitle, Len(sValue))) Then
                'en de- versie
                GetBiosAgendaFilmURL = sLink
                Exit Do
            ElseIf Len(sValue) > Len(psFilmTitle) AndAlso LCase(Left(sValue, Len(psFilmTitle))) = LCase(psFilmTitle) Then
                'ov- versie
                GetBiosAgendaFilmURL = sLink
                Exit Do
            ElseIf LCase(StripChars(sValue)) = LCase(StripChars(psFilmTitle)) Then
                GetBiosAgendaFilmURL = sLink
                Exit Do
            ElseIf Right(psFilmTitle, 1) = "2" AndAlso LCase(sValue) = LCase(Replace(psFilmTitle, "2", "two")) Then
                'check for move titles ending with 2 too
                GetBiosAgendaFilmURL = sLink
                Exit Do
            End If
        Loop
    End Function

    ''' <summary>
    ''' Only the "&amp;uuml;" entity is decoded; other entities stay in the text and will not equal
    ''' a plain library title.
    ''' </summary>
    Private Function ConvertHTMLChars(ByVal sString As String) As String
        ConvertHTMLChars = sString

        ConvertHTMLChars = Replace(ConvertHTMLChars, "&uuml;", Chr(252))
    End Function

    ''' <summary>
    ''' Both titles pass through the same replacements, so "Bert en Ernie" matches "Bert &amp;
    ''' Ernie". The "en" inside words is replaced too, for example "Frozen" becomes "Froz&amp;", but
    ''' this happens on both sides alike.
    ''' </summary>
    Private Function StripChars(ByVal sString As String) As String
        StripChars = sString
        'remove sym
        StripChars = Replace(StripChars, "!", "")
        'these are syn
        StripChars = Replace(StripChars, "en", "&")
        'remove double space
        StripChars = Replace(StripChars, "  ", " ")
    End Function

    ''' <summary>
    ''' Parses one leading &lt;option value="..."&gt;text&lt;/option&gt; from pstrData and advances
    ''' pstrData past it. The offsets skip "&lt;option " (8 chars), the closing quote plus one
    ''' character, and "&lt;/option&gt;" (9 chars). plngValue is set only when the value is numeric
    ''' and is otherwise left unchanged.
    ''' </summary>
    Public Sub GetOptionValue(ByRef pstrData, ByRef pstrString, ByRef plngValue)
        If Left(pstrData, 7) = "<option" Then
            pstrData = Mid(pstrData, 9)
            If Left(pstrData, 7) = "value=""" Then
                'First get value

                pstrData = Mid(pstrData, 8)
                Dim lngPos As Integer
                Dim sValue As String

                lngPos = InStr(pstrData, """")
                If lngPos <> 0 Then
                    sValue = Left(pstrData, lngPos - 1)
                    pstrData = Mid(pstrData, lngPos + 2)
                    If Left(pstrData, 20) = "selected=""selected"">" Then pstrData = Mid(pstrData, 21)

                    lngPos = InStr(pstrData, "</option>")

                    If lngPos <> 0 Then
                        pstrString = Left(pstrData, lngPos - 1)
                        If IsNumeric(sValue) Then
                            plngValue = Val(sValue)
                        End If

                        pstrData = Mid(pstrData, lngPos + 10)

                        pstrString = Replace(pstrString, "&#039;", "'")
                        pstrString = Replace(pstrString, "&#233;", "é")
                        pstrString = Replace(pstrString, "&quot;", """")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The wildcard deletes every file with these suffixes in the temp folder, including files
    ''' cached by earlier runs.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT1)
        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT2)
    End Sub
End Class

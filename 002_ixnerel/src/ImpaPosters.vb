' Fills a poster-image tag for every unique media alias in a media library, and the constructor
' does all of the work. For each alias it either uses a matching .jpg already in the poster folder
' or calls GetPosterPath. GetPosterPath saves a site-restricted Google search page to the temp
' folder once per alias, then rewrites the title step by step, calling GetNextLink on that page
' until it builds a poster URL. Throughout, the code treats "N/A" as the not-found result. Dispose
' removes the cached search pages and other matching temp files afterwards.
Imports ixnerel.Common

Public Class ImpaPosters
    Implements IDisposable
    Private Const DEBUG_ON As Boolean = False
    Private Const SOURCE_LABEL As String = "[ImpaPosters]"
    ''' <summary>
    ''' IMPA_TEMP_NAME and IMPA_TEMP_EXT wrap the cleaned alias to name each cached search page, and
    ''' Dispose matches the same pair with a wildcard.
    ''' </summary>
    Private Const IMPA_TEMP_NAME As String = "ImpaPosters-"
    Private Const IMPA_TEMP_EXT As String = ".tmp"
    Private Const TEMP_FILE_EXT As String = "-impa.tmp" 'used in the search for items to remove
    Private Const IMPA_OLDEST_YEAR As Integer = 1972
    Private oMediaLibrary As MediaLibrary
    Private oLogFile As LogFile
    Private sPosterImageTag As String
    Private sTempFolderPath As String
    Private sPosterFolderPath As String
    ''' <summary>
    ''' Compared with the exact string "True", so any other value, including "true", keeps tag
    ''' values the library already has.
    ''' </summary>
    Private sPreferred As String

    ''' <summary>
    ''' Constructing the object runs the whole scan and may download pages, so Dispose should follow
    ''' to delete the cached files.
    ''' </summary>
    Public Sub New(ByRef newMediaLibrary As MediaLibrary, ByRef newLogFile As LogFile, ByVal PosterImageTag As String, ByVal TempFolderPath As String, ByVal PosterFolderPath As String, ByVal Preferred As String)
        oMediaLibrary = newMediaLibrary
        oLogFile = newLogFile
        sPosterImageTag = PosterImageTag
        sTempFolderPath = TempFolderPath
        sPosterFolderPath = PosterFolderPath
        sPreferred = Preferred

        oMediaLibrary.AddMediaTag(sPosterImageTag)

        'start processing
        oLogFile.AddEntry(SOURCE_LABEL & " Searching for posters ...")
        Dim i As Object
        Dim sPosterPath As Object
        Dim arrAliases As Object = oMediaLibrary.GetUniqueMediaAliases(False)
        For i = 0 To UpBound(arrAliases, 1)
            oLogFile.AddEntry(vbTab & """" & arrAliases(i) & """")
            'check for preferred poster first
            If sPreferred <> "True" AndAlso Not oMediaLibrary.GetMediaValue(arrAliases(i), sPosterImageTag).Trim = "" Then Continue For
            'if there use it
            If FileExists(sPosterFolderPath & CleanUpFileName(arrAliases(i)) & ".jpg") Then
                'silent
                oMediaLibrary.AddMediaValue(arrAliases(i), sPosterImageTag, sPosterFolderPath & CleanUpFileName(arrAliases(i)) & ".jpg")
            Else
                sPosterPath = GetPosterPath(arrAliases(i), PercentComplete(i, UpBound(arrAliases, 1), 0, 0))
                ' Failed lookups write nothing, so the alias keeps whatever tag value it had.
                If Not sPosterPath = "N/A" Then
                    oMediaLibrary.AddMediaValue(arrAliases(i), sPosterImageTag, sPosterPath)
                End If
            End If
        Next i
        oLogFile.AddEntry(SOURCE_LABEL & " Completed.")
        oLogFile.AddEntry("")

    End Sub

    ''' <summary>
    ''' The percentcomplete argument plays no part in the lookup; the result is a poster .jpg URL or
    ''' "N/A".
    ''' </summary>
    Private Function GetPosterPath(ByVal movietitle As String, ByVal percentcomplete As Integer) As String
        Dim sLinkToGetPoster As Object
        'remove some words that can be confused
        Dim oldTitle As Object = movietitle
        Dim sSearchPageFile As Object
        Dim sPattern As Object
        Dim sMovieToSearchFor As Object
        sPattern = ", The"
        ' InStr on the reversed strings returning 1 means the title ends with the pattern; for
        ' "Matrix, The", "ehT ,xirtaM" starts with "ehT ,", so the article is moved to the front.
        If InStr(StrReverse(oldTitle), StrReverse(sPattern)) = 1 Then
            oldTitle = "The " & GetSubStringFirstLast(oldTitle, "", sPattern)
        End If
        sPattern = ", A"
        If InStr(StrReverse(oldTitle), StrReverse(sPattern)) = 1 Then
            oldTitle = "A " & GetSubStringFirstLast(oldTitle, "", sPattern)
        End If
        sMovieToSearchFor = oldTitle
        ' The cache name uses the original alias, not the rewritten title, and an existing file is
        ' reused without downloading again, so every retry below searches the same saved page.
        sSearchPageFile = sTempFolderPath & IMPA_TEMP_NAME & CleanUpFileName(movietitle) & IMPA_TEMP_EXT

        'the temp file name that will be created
        If Not FileExists(sSearchPageFile) Then
            'save it if not
            SaveWebPageToFile(sSearchPageFile, "http://www.google.com/cse?cx=CSE_ID_PLACEHOLDER&cof=FORID%3A9&ie=ISO-8859-1&q=" & CleanUpURL(sMovieToSearchFor, True) & "&sa=Search#850", True)
        End If
        oldTitle = sMovieToSearchFor
        'get the page for the initial search
        sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)

        ' The fallbacks are cumulative: each edit applies to the title as changed by earlier
        ' steps, and the chain stops at the first link found. For example, "Tom and Jerry - The
        ' Movie" becomes "Tom & Jerry - The Movie" at the " and " step, then "Tom & Jerry: The
        ' Movie" at the " - " step.
        If sLinkToGetPoster = "N/A" Then
            sPattern = " 3: "
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = Replace(oldTitle, sPattern, ": ")
            End If
            sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = "The "
            If InStr(oldTitle, sPattern) = 1 Then
                oldTitle = GetSubString(oldTitle, sPattern, "")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = ": Volume "
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = Replace(oldTitle, sPattern, " Vol ")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = " and "
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = Replace(oldTitle, sPattern, " & ")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = " - "
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = Replace(oldTitle, sPattern, ": ")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = "-"
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = Replace(oldTitle, sPattern, " ")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = ","
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = Replace(oldTitle, sPattern, ":")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        ' Collapsing ": " to ":" here means the next step cuts the title at that colon.
        If sLinkToGetPoster = "N/A" Then
            sPattern = ": "
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = Replace(oldTitle, sPattern, ":")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = ":"
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = GetSubString(oldTitle, "", sPattern)
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = "'s "
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = GetSubString(oldTitle, sPattern, "")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        If sLinkToGetPoster = "N/A" Then
            sPattern = "' "
            If InStr(oldTitle, sPattern) > 0 Then
                oldTitle = GetSubString(oldTitle, sPattern, "")
                sLinkToGetPoster = GetNextLink(sSearchPageFile, oldTitle)
            End If
        End If

        ' If every rewrite fails, this is still "N/A".
        Return sLinkToGetPoster

    End Function

    Private Function GetNextLink(ByVal filepath As String, ByVal fixedtitle As String) As String
        'this function searches for the first link that contains the text fixedtitle
        '<div class=g><h2 class=r><a href="http://www.impawards.com/1978/handyman_the_poster.html" class=l><b>...</b> <em>The Handyman</em> poster - Internet Movie Poster Awards Gallery</a></h2><div>
        Dim oText As Object = ReadTextFile(filepath)
        oText = LCase(oText).replace("  ", " ")
        oText = CleanUpHtmlText(oText)
        Dim sResult1 As Object = GetSubString(oText, "<div class=g><h2 class=r>", "poster - internet movie poster")
        Dim arrLink As String()
        Dim sLink As String
        Dim sFilm_Title As String
        Dim i As Integer
        While Not sResult1 = "N/A"
            ' The title must directly follow "em>", but IndexOf matches any emphasized text that
            ' begins with it, so "alien" also accepts "aliens".
            If sResult1.ToString.IndexOf("em>" & LCase(fixedtitle)) > 0 Then
                'found it so get the filepath
                oText = GetSubString(sResult1, "href=""http://www.impawards.com/", ".html")

                arrLink = oText.split("/")
                sLink = ""
                sFilm_Title = ""
                For i = 0 To arrLink.Length - 2
                    sLink &= arrLink(i) & "/"
                Next i
                sFilm_Title = arrLink(arrLink.Length - 1)
                sResult1 = "http://www.impawards.com/" & sLink & "posters/" & sFilm_Title & ".jpg"
                Exit While
            End If
            'keep looking
            oText = GetSubString(oText, "poster - internet movie poster awards gallery", "")
            sResult1 = GetSubString(oText, "<a", "poster - internet movie poster awards gallery</a>")
        End While
        Return sResult1
    End Function

    ''' <summary>
    ''' Takes the first img src after the first "&lt;/table&gt;" in a saved page, lowercased.
    ''' </summary>
    Private Function GetPosterLink(ByVal filepath As String) As String
        Dim oText As Object = ReadTextFile(filepath)
        oText = LCase(oText)
        'these links should be the second in the list
        'location: <img src="http://posters.impawards.com/1978/posters/handyman_the.jpg">
        oText = GetSubString(oText, "</table>", "")
        oText = GetSubString(oText, "<img src=""", """")
        Return oText
    End Function
#Region " IDisposable Support "
    ''' <summary>
    ''' Clears both the cached search pages and any file in the temp folder ending in "-impa.tmp".
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteFileSpec(sTempFolderPath & IMPA_TEMP_NAME & "*" & IMPA_TEMP_EXT)
        DeleteFileSpec(sTempFolderPath & "*" & TEMP_FILE_EXT)
    End Sub

#End Region

End Class

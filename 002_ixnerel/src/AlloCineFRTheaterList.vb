''' <summary>
''' Builds the list of theater names and their codes for one city from AlloCine search results, and
''' the constructor builds it at once. CreateTheaterList fetches search pages one after another for
''' as long as a link to the next page number is found, and joins their cinema sections into one
''' temp file. It then reads that file and keeps the table rows whose location part matches the
''' city. Names and codes go into asTheaterList and asTheaterCodeList, which GetTheaterList and
''' GetTheaterCodeList return. Dispose removes every AlloCine theater-list temp file in the folder,
''' not only this city's.
''' </summary>
Public Class AlloCineFRTheaterList
    Inherits AlloCine_FR_Common_Declarations

    Implements IDisposable

    Private sCityName As String

    Public Sub New(ByVal CityLocation As String, _
                   ByVal TempFolderPath As String)
        ' sCityLocation is the URL-cleaned form used in the query and the file name, while
        ' sCityName keeps the raw text for matching against row locations.
        sCityLocation = CleanUpURL(CityLocation, False)
        sCityName = CityLocation
        sTempFolderPath = TempFolderPath
        CreateTheaterList()
    End Sub


    Private Sub CreateTheaterList()

        Dim lcTemp, lcNextPageLink, lcPageCurr, lcRes, lcCin As Object


        ' The combined results of all pages are cached under the city's file name, so later
        ' instances for the same city reuse it until Dispose deletes it.
        If Not FileExists(sTempFolderPath & "AlloCineFR-TheaterList-" & CleanUpFileName(sCityLocation) & ".tmp") Then
            SaveWebPageToFile(sTempFolderPath & "AlloCineFR-TheaterList-" & CleanUpFileName(sCityLocation) & ".tmp", _
                                 "http://www.allocine.fr/recherche/default.html?motcle=" & sCityLocation & "&rub=3&page=1", True)
            lcRes = ReadTextFile(sTempFolderPath & "AlloCineFR-TheaterList-" & CleanUpFileName(sCityLocation) & ".tmp")

            ' Page 1 is already saved, so paging starts at 2; the loop below stops once the search
            ' for a link ending in "&rub=3&page=" plus this number gives "N/A".
            lcPageCurr = 2
            lcNextPageLink = GetSubString(lcRes, "/recherche/default.html", "&rub=3&page=" & lcPageCurr)

            ' The first page is cut at the search form, while later pages are cut at a different
            ' end marker.
            lcRes = GetSubString(lcRes, ">Cinémas <h4>", "<h3><b>Rechercher :")

            Do Until lcNextPageLink = "N/A"
                ' Each page overwrites the same temp file, which holds the combined text only
                ' after the write that follows the loop.
                SaveWebPageToFile(sTempFolderPath & "AlloCineFR-TheaterList-" & CleanUpFileName(sCityLocation) & ".tmp", _
                                 "http://www.allocine.fr/recherche/default.html?motcle=" & sCityLocation & "&rub=3&page=" & lcPageCurr, True)
                lcTemp = ReadTextFile(sTempFolderPath & "AlloCineFR-TheaterList-" & CleanUpFileName(sCityLocation) & ".tmp")

                ' The counter moves on before the next-link search, so after fetching page 2 the
                ' code looks for a link to page=3.
                lcPageCurr = lcPageCurr + 1

                lcNextPageLink = GetSubString(lcTemp, "/recherche/default.html", "&rub=3&page=" & lcPageCurr)
                lcTemp = GetSubString(lcTemp, ">Cinémas <h4>", "class=""flechejauneinv""/>")
                lcRes = lcRes + lcTemp
            Loop
            WriteTextFile(sTempFolderPath & "AlloCineFR-TheaterList-" & CleanUpFileName(sCityLocation) & ".tmp", True, lcRes)
        End If

        lcRes = ReadTextFile(sTempFolderPath & "AlloCineFR-TheaterList-" & CleanUpFileName(sCityLocation) & ".tmp")

        Do
            ' Each pass takes the first remaining row and the first theater code in lcRes, then
            ' removes that row so the next pass sees the following one; the loop ends when no row
            ' is left and lcTemp is "N/A".
            lcTemp = GetSubString(lcRes, "<tr><td colspan=""2"" valign=""top"">", "</td></tr><tr>")
            lcCin = GetSubString(lcRes, "/seance/salle_gen_csalle=", ".html")

            If lcTemp <> "N/A" Then
                lcRes = Replace(lcRes, "<tr><td colspan=""2"" valign=""top"">" & lcTemp & "</td></tr><tr>", "")
            End If

            lcTemp = GetSubString(lcTemp, """>", "")
            lcTemp = Replace(lcTemp, "&nbsp;", "")

            If lcTemp <> "N/A" Then
                lcTemp = StripAnyHTML(lcTemp).Trim()

                Dim lcLocation As String
                ' The text after the last " - " holds the location. A row matches when it ends
                ' with ", <city>" or starts with the city, ignoring case and the listed accents.
                lcLocation = NormalizeName(GetSubStringLastLast(lcTemp, " - ", ""))
                If lcLocation.EndsWith(", " & NormalizeName(sCityName)) OrElse _
                   lcLocation.StartsWith(NormalizeName(sCityName)) Then
                    'Retain only the city and theater name
                    lcTemp = GetSubString(lcTemp, "", " - ")
                    If Not asTheaterList Is Nothing Then
                        ' A name already listed is skipped without storing its code; Continue Do
                        ' still checks the Loop Until condition, and lcTemp is not "N/A" here.
                        If ArraySearch(asTheaterList, lcTemp) <> -1 Then Continue Do
                    End If
                    ' Both arrays grow by one together, so the same index refers to the same
                    ' theater in each.
                    ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                    asTheaterList(UpBound(asTheaterList, 1)) = CleanUpHtmlText(lcTemp)
                    ReDim Preserve asTheaterCodeList(UpBound(asTheaterCodeList, 1) + 1)
                    asTheaterCodeList(UpBound(asTheaterCodeList, 1)) = lcCin
                End If
            End If
        Loop Until lcTemp = "N/A"

    End Sub


    ''' <summary>
    ''' Lower-cases the name and replaces only the listed accented letters with plain ones, so
    ''' "Nîmes" becomes "nimes" and matches a row written either way.
    ''' </summary>
    Private Function NormalizeName(ByVal Name As String) As String
        Name = Name.ToLower()
        Name = Replace(Name, "à", "a")
        Name = Replace(Name, "á", "a")
        Name = Replace(Name, "è", "e")
        Name = Replace(Name, "é", "e")
        Name = Replace(Name, "î", "i")
        Name = Replace(Name, "ì", "i")
        Name = Replace(Name, "ò", "o")
        Name = Replace(Name, "ù", "u")
        Name = Replace(Name, "ü", "u")

        Return Name
    End Function


    Public Function GetTheaterList() As String()
        GetTheaterList = asTheaterList
    End Function

    Public Function GetTheaterCodeList() As String()
        GetTheaterCodeList = asTheaterCodeList
    End Function


    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' The wildcard matches the cache files of all cities in this folder.
        DeleteFileSpec(sTempFolderPath & "AlloCineFR-TheaterList-*.tmp")
    End Sub

End Class

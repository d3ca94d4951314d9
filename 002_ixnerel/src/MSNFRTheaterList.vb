''' <summary>
''' Downloads a location search results page once into a temp file named from the cleaned location,
''' then collects the text of every theatre link in it into the inherited asTheaterList. The
''' constructor does all the work, so GetTheaterList only returns what was already collected, and
''' Dispose deletes the temp files by wildcard.
''' </summary>
Public Class MSNFRTheaterList
    Inherits MSN_FR_Common_Declarations
    Implements IDisposable

    Public Sub New(ByVal PostalOrCityLocation As String, ByVal TempFolderPath As String)
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation)
        sTempFolderPath = TempFolderPath
        CreateTheaterList()
    End Sub

    Private Sub CreateTheaterList()
        Dim sTemp As Object
        Dim sTheaterName As Object
        Dim sSearchString As Object
        Dim sURL As String

        'Create Temp File
        sURL = "http://allocine.msn.fr/recherche/default.html?motcle=" & _
            sPostalOrCityLocation & "&rub=3&page=1"
        ' An existing file for the same location is reused, so a page saved earlier is parsed
        ' again without a new download.
        If Not FileExists(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
                THEATER_TEMP_EXT) Then
            SaveWebBinaryToFile(sTempFolderPath & THEATER_TEMP_NAME & _
                sPostalOrCityLocation & THEATER_TEMP_EXT, sURL)
        End If

        sTemp = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & _
            sPostalOrCityLocation & THEATER_TEMP_EXT)
        'exit if nothing was downloaded
        If sTemp = "" Then Exit Sub

        sSearchString = "href=""/seance/salle_gen_csalle="

        If InStr(sTemp, sSearchString) > 0 Then
            Do
                ' Each pass cuts the text to what follows the next link marker, and the later cut
                ' past "</a" drops that link, so the loop moves forward one link at a time and
                ' stops when no marker is left.
                sTemp = GetSubString(sTemp, sSearchString, "")
                sTheaterName = GetSubString(sTemp, ">", "</a")
                sTheaterName = StripAnyHTML(sTheaterName)

                ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                asTheaterList(UpBound(asTheaterList, 1)) = sTheaterName

                sTemp = GetSubString(sTemp, "</a", "")

            Loop While InStr(sTemp, sSearchString) <> 0
        End If
    End Sub

    Public Function GetTheaterList() As String()
        Return asTheaterList
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        DeleteFileSpec(sTempFolderPath & "MsnFR-TheaterList-*.tmp")
    End Sub
End Class

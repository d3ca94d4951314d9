''' <summary>
''' Builds, or reuses from a per-location, per-date temp file, the concatenated schedule pages of every cinema for
''' the location.
''' </summary>
Public Class YahooItalyTheaterList
    Inherits Yahoo_Italy_Common_Declarations
    Implements IDisposable

    Const DATE_URL_FORMAT As String = "yyyy-MM-dd"

    Public Sub New(ByVal Country As String, ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
        sCountry = Country
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation)
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath
        CreateTheaterList()
    End Sub

    Private Sub CreateTheaterList()
        Dim sPage As Object
        Dim sTemp As Object
        Dim sWebPage As Object

        'Create Temp File
        If Not FileExists(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
                Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) Then
            SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
                Format(dTargetDate, DATE_FILE_FORMAT) & TEMP_FILE_EXT, _
                "http://it.movies.yahoo.com/cinemas/index.html?zip=" & _
                sPostalOrCityLocation & "&sp=sel", True)

            'Create Theater List 
            sWebPage = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
                Format(dTargetDate, DATE_FILE_FORMAT) & TEMP_FILE_EXT)
            ' Keeps only the cinema options after "Tutti i cinema". "value=" is added back because
            ' cutting at the marker drops it.
            sWebPage = GetSubString(sWebPage, "value="""">Tutti i cinema</option>", _
                "</select>")
            sWebPage = GetSubString(sWebPage, "value=", "")
            sWebPage = "value=" & sWebPage

            'download all the movie schedules based on each cinema
            sTemp = ""
            'loop thru each cinema
            Do
                Dim sCinemaNum As Object = GetSubString(sWebPage, "value=""", """")

                If sCinemaNum <> "N/A" Then
                    Dim sCinemaUrl As String = "http://it.movies.yahoo.com/cinemas/index.html?dt=" & Format(dTargetDate, DATE_URL_FORMAT) & _
                        "&cid=" & sCinemaNum & "&zip=" & sPostalOrCityLocation & "&sp=mov"
                    ' Every cinema page overwrites the same working file, so it must be read back
                    ' before the next download; the cache file is written only once all are read.
                    SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
                        Format(dTargetDate, DATE_FILE_FORMAT) & TEMP_FILE_EXT, _
                        sCinemaUrl, True)

                    'Add temp page to temp variable
                    sPage = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
                        Format(dTargetDate, DATE_FILE_FORMAT) & TEMP_FILE_EXT)
                    sPage = Replace(sPage, vbCr, "")
                    sPage = Replace(sPage, vbLf, "")
                    sTemp = sTemp & sPage
                End If
                'cleanup
                sWebPage = GetSubString(sWebPage, "</option>", "")
            Loop While sWebPage <> "N/A"

            ' The cache file holds all cinema pages joined together.
            WriteTextFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
                Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, True, sTemp)
        End If

        sWebPage = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & _
            Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        ' Each cinema page yields one name: the text after "del cinema <strong>" up to
        ' "</strong>", found after that page's "ai cercato <strong>".
        Do
            sWebPage = GetSubString(sWebPage, "ai cercato <strong>", "")
            sWebPage = GetSubString(sWebPage, "del cinema <strong>", "")
            sTemp = sWebPage
            sTemp = GetSubString(sTemp, "", "</strong>")
            If sTemp <> "N/A" Then
                ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                asTheaterList(UpBound(asTheaterList, 1)) = sTemp
            End If
        Loop While sTemp <> "N/A"
    End Sub

    Public Function GetTheaterList() As String()
        ' Returns Nothing when no theatre name was found.
        Return asTheaterList
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Deletes every "YahooIT-*.tmp" in the folder, cached lists for other dates included.
        DeleteFileSpec(sTempFolderPath & "YahooIT-*.tmp")
    End Sub
End Class

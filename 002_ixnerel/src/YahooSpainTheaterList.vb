''' <summary>
''' Builds the list of cinema names for one location and date from the Spanish Yahoo movies site,
''' keeping the scraped pages in one temp file named after the location and date. The constructor
''' stores the cleaned location, date and folder, then runs CreateTheaterList, so all downloading
''' happens during construction and GetTheaterList only returns the filled array. If the cache file
''' is missing, the cinema selection page is fetched and each cinema ID in it triggers another
''' download; the joined pages then replace the cache. Either way, the names are parsed from that
''' file.
''' </summary>
Public Class YahooSpainTheaterList : Inherits Yahoo_Spain_Common_Declarations : Implements IDisposable

#Region "Constants"
    Private Const DATE_URL_FORMAT As String = "yyyy-MM-dd"
#End Region

    Public Sub New(ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
        'our constructor...
        sPostalOrCityLocation = Common.CleanUpURL(PostalOrCityLocation, False)
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        CreateTheaterList()

    End Sub

    Private Sub CreateTheaterList()
        Dim sHTML, sValue, sList As Object

        ' The cache file name carries the location and the date, so each location on a date has
        ' its own file.
        If Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) = False Then
            ' The cache path first holds the cinema selection page for the location, which is read
            ' back at once to collect the cinema IDs.
            Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://es.movies.yahoo.com/cinemas/index.html?zip=" & sPostalOrCityLocation & "&sp=sel", True)

            sHTML = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
            sHTML = Common.GetSubString(sHTML, "value="""">Todos los cines</option>", "</select>")
            sHTML = Common.GetSubString(sHTML, "value=", "")
            ' Re-adding "value=" gives the first option the same shape as the later ones, so one
            ' loop handles all options after the all-cinemas entry.
            sHTML = "value=" & sHTML

            sList = ""
            Do
                ' Each option value is a cinema ID. That cinema's page for the date is downloaded
                ' into the same cache path, read back without line breaks and appended, and the
                ' loop ends when no "</option>" remains.
                Dim sID As Object = Common.GetSubString(sHTML, "value=""", """")
                If sID <> "N/A" Then
                    Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, _
                    "http://es.movies.yahoo.com/cinemas/index.html?dt=" & Format(dTargetDate, DATE_URL_FORMAT) & _
                    "&cid=" & sID & "&zip=" & sPostalOrCityLocation & "&sp=mov", True)
                    sValue = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
                    sValue = Replace(sValue, vbCr, "")
                    sValue = Replace(sValue, vbLf, "")
                    sList = sList & sValue
                End If
                sHTML = Common.GetSubString(sHTML, "</option>", "")

            Loop Until sHTML = "N/A"

            ' The joined pages replace the selection page, so a later run for the same location
            ' and date skips every download.
            Common.WriteTextFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, True, sList)
        End If

        sHTML = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)

        Do
            ' Each pass skips two "en <strong>" markers and takes the text up to "</strong>" as
            ' one cinema name. The loop ends when a marker or the closing tag is missing.
            sHTML = Common.GetSubString(sHTML, "en <strong>", "")
            sHTML = Common.GetSubString(sHTML, "en <strong>", "")

            sValue = sHTML
            sValue = Common.GetSubString(sValue, "", "</strong>")

            If sValue <> "N/A" Then
                'add to an array...
                ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                asTheaterList(UpBound(asTheaterList, 1)) = sValue
            End If
        Loop Until sValue = "N/A"

    End Sub

    Public Function GetTheaterList() As String()
        Return asTheaterList
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Deletes every file in the temp folder that matches the pattern, not only this location's
        ' file.
        Common.DeleteFileSpec(sTempFolderPath & "YahooSpain-*.tmp")
    End Sub
End Class

' Builds the list of UK cinemas for a location and date. It also leaves behind the combined HTML
' file that YahooUK.GetMovieData parses. On a cache miss, it reads cinema IDs from the search
' page's dropdown, downloads each cinema's listing for the date, and concatenates the results into
' one temp file. It then reads theater names from that file, in order. Dispose deletes every
' "YahooUK-" temp file.
Option Explicit On
Public Class YahooUKTheaterList
    Inherits Yahoo_UK_Common_Declarations
    Implements IDisposable

    Private Const DATE_URL_FORMAT As String = "yyyy-MM-dd"

#Region " Constructor "
    Public Sub New(ByVal Country As String, ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)

        MyBase.New()
        sCountry = Country
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation)
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath
        CreateTheaterList()

    End Sub
#End Region

#Region " Subroutines and Functions "

    Private Sub CreateTheaterList()

        Dim sTempData, sTheaterHTML, sTheaterID, sTheaterName

        ' The temp file serves as both download buffer and final cache. If it exists, every
        ' download is skipped and the cached combined page is parsed directly.
        If Not (FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)) Then

            SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://uk.movies.yahoo.com/cinemas/index.html?zip=" & sPostalOrCityLocation & "&sp=sel", True)

            sTempData = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
            ' Only options after the "All cinemas" entry are used. "value=" is added back because
            ' the cut removed it, and the loop's first match needs it.
            sTempData = GetSubString(sTempData, "value="""">All cinemas</option>", "</select>")
            sTempData = GetSubString(sTempData, "value=", "")
            sTempData = "value=" & sTempData

            sTheaterHTML = ""
            Do

                sTheaterID = GetSubString(sTempData, "value=""", """")
                If (sTheaterID <> "N/A") Then

                    ' The URL date uses dashes, while the file name uses eight bare digits. Each
                    ' cinema page overwrites the temp file, and its line-break-free text is
                    ' appended to sTheaterHTML.
                    SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://uk.movies.yahoo.com/cinemas/index.html?dt=" & Format(dTargetDate, DATE_URL_FORMAT) & "&cid=" & sTheaterID & "&zip=" & sPostalOrCityLocation & "&sp=mov", True)

                    sTheaterName = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
                    sTheaterName = Replace(sTheaterName, vbCr, "")
                    sTheaterName = Replace(sTheaterName, vbLf, "")
                    sTheaterHTML = sTheaterHTML & sTheaterName

                End If

                sTempData = GetSubString(sTempData, "</option>", "")

            Loop Until (sTempData = "N/A")
            ' The concatenated pages replace the last single page in the temp file. That gives one
            ' file holding every cinema's section.
            WriteTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, True, sTheaterHTML)

        End If

        sTheaterHTML = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        Do
            ' Each cinema page gives one name, the text between "at <strong>" and "</strong>"
            ' after the search heading. The loop ends at the first "N/A".
            sTheaterHTML = GetSubString(sTheaterHTML, "ou searched for <strong>", "")
            sTheaterHTML = GetSubString(sTheaterHTML, "at <strong>", "")

            sTheaterName = sTheaterHTML
            sTheaterName = GetSubString(sTheaterName, "", "</strong>")
            If (sTheaterName <> "N/A") Then
                ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                asTheaterList(UpBound(asTheaterList, 1)) = sTheaterName
            End If
        Loop Until (sTheaterName = "N/A")

    End Sub

    Public Function GetTheaterList() As String()

        Return asTheaterList

    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose

        DeleteFileSpec(sTempFolderPath & "YahooUK-*.tmp")

    End Sub

#End Region

End Class

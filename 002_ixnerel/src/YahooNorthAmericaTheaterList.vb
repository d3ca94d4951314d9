' Downloads a Yahoo showtimes page for a North American location and date, caches it in the temp
' folder, and fills the inherited asTheaterList with the theater names found in it. The
' constructor does all the work, so GetTheaterList can be called straight after construction.
' Dispose deletes the cached pages.
Option Explicit On
Public Class YahooNorthAmericaTheaterList
    Inherits Yahoo_NorthAmerica_Common_Declarations
    Implements IDisposable

    Private Const DATE_URL_FORMAT As String = "yyyyMMdd"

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

        ' The folder path is joined directly to the prefix and an eight-digit year-month-day date,
        ' so it must end with a separator. If the file already exists, the download is skipped.
        Dim sTempFile As String = sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_URL_FORMAT) & THEATER_TEMP_EXT
        Dim sTheaterHTML, sTheater

        If Not (FileExists(sTempFile)) Then
            ' Only an exact UNITED_STATES match uses the US site; any other country value uses the
            ' Canadian one.
            If (sCountry = UNITED_STATES) Then
                SaveWebPageToFile(sTempFile, "http://movies.yahoo.com/showtimes/showtimes.html?z=" & sPostalOrCityLocation & "&date=" & Format(dTargetDate, DATE_URL_FORMAT) & "&nt=" & THEATER_SAMPLE_SIZE, True)
            Else
                SaveWebPageToFile(sTempFile, "http://ca.movies.yahoo.com/showtimes/showtimes.html?z=" & sPostalOrCityLocation & "&date=" & Format(dTargetDate, DATE_URL_FORMAT) & "&nt=" & THEATER_SAMPLE_SIZE, True)
            End If
        End If

        sTheaterHTML = ReadTextFile(sTempFile)
        Do
            ' The anchor number is the last stored index plus two: with names at indexes 0 to 2,
            ' the next anchor sought is #T4. The loop stops at the first missing anchor, when the
            ' result is "N/A".
            sTheater = GetSubString(sTheaterHTML, "href=""#T" & CStr(UpBound(asTheaterList, 1) + 2) & """>", "</a>")
            If (sTheater <> "N/A") Then
                ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                asTheaterList(UpBound(asTheaterList, 1)) = sTheater
            End If
        Loop Until (sTheater = "N/A")

    End Sub

    Public Function GetTheaterList() As String()

        Return asTheaterList

    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose

        DeleteFileSpec(sTempFolderPath & "YahooNorthAmerica-*.tmp")

    End Sub

#End Region

End Class

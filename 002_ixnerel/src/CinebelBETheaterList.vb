''' <summary>
''' Collects, as soon as it is constructed, the names of cinebel.be theaters whose city cell
''' contains the given city name, case-insensitively. It reads the same cached all-theaters list
''' file that CinebelBE uses, fetching the page when its check finds no file, and GetTheaterList
''' returns the names in page order.
''' </summary>
Public Class CinebelBETheaterList
    Inherits Cinebel_BE_Common_Declarations
    Implements System.IDisposable

    Public Sub New(ByVal PostalOrCityLocation As String, ByVal TempFolderPath As String)
        sPostalOrCityLocation = CleanUpURL(PostalOrCityLocation, False)
        sCityName = PostalOrCityLocation
        sTempFolderPath = TempFolderPath
        CreateTheaterList()
    End Sub

    Private Sub CreateTheaterList()
        Dim strFieldDelimeter As String
        Dim strTemp As String
        Dim strTheater As String
        Dim strLocation As String

        If Not FileExists(sTempFolderPath & THEATER_TEMP_NAME & sPostalOrCityLocation & THEATER_TEMP_EXT) Then
            SaveWebPageToFile(sTempFolderPath & "CinebelBE-TheaterList.tmp", "http://www.cinebel.be/nl/film/alle-bioscopen/?order=1&orderBy=city", True)
        End If

        '****************************************************************

        strTemp = ReadTextFileUTF8(sTempFolderPath & "CinebelBE-TheaterList.tmp")

        ' If the page reads as empty, no names are added and the list stays as it was.
        If strTemp = "" Then
            Exit Sub
        End If

        strFieldDelimeter = "<td class=""theatre""><a"

        If InStr(strTemp, strFieldDelimeter) > 0 Then
            Do
                strTemp = GetSubString(strTemp, strFieldDelimeter, "")
                strTheater = GetSubString(strTemp, ">", "</a")
                ' The city is the text of the cell after the link's cell.
                strLocation = GetSubString(GetSubString(strTemp, "<td", ""), ">", "<")

                If InStr(LCase(strLocation), LCase(sCityName)) > 0 Then
                    ' Each match is appended at the end, so names keep page order and a name
                    ' listed twice appears twice.
                    ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                    asTheaterList(UpBound(asTheaterList, 1)) = strTheater
                End If

                strTemp = GetSubString(strTemp, "</a", "")
            Loop While InStr(strTemp, strFieldDelimeter) <> 0
        End If

        '*****************************************************
    End Sub

    Public Function GetTheaterList() As String()
        ' The field's array itself is returned, not a copy, so changes made by the caller show
        ' here too.
        GetTheaterList = asTheaterList
    End Function

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
#End Region

End Class

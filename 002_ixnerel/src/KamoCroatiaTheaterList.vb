''' <summary>
''' Builds parallel lists of cinema names and page links for one Croatian chain, keeping only
''' cinemas whose listed name ends with the requested location.
''' </summary>
Public Class KamoCroatiaTheaterList
    Inherits Kamo_Croatia_Common_Declarations
    Implements IDisposable

    Private Const DATE_URL_FORMAT As String = "yyyy-MM-dd"

    Public Sub New(ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
        ' The location is kept as written and cleaned as HTML text when it is compared with the
        ' site's display names.
        sPostalOrCityLocation = PostalOrCityLocation
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath
        CreateTheaterList()
    End Sub

    Private Sub CreateTheaterList()
        Dim theaterhtml, theaterURLSuffix As Object
        Dim currentline As Object

        'Change the below file to the html file of a full online listing of all the Theaters in that chain. Then update the below info accordingly.
        'If the file does not exist in the temp directory from today, download the online list of theaters for this chain.
        If Not (Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)) = True Then
            ' The ids of -1 request the page listing every cinema. It is read as ISO-8859-2 so
            ' Croatian letters survive, and it is cached per target date so a same-day rerun skips
            ' the download.
            Common.SaveWebPageToFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://www.kamo.hr/pls/ci/cinema.cinema?i_cinema_id=-1&i_city_id=-1&i_county_id=-1", "iso-8859-2", False)
        End If

        'This reads the downloaded file into a string.
        theaterhtml = Common.ReadTextFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "iso-8859-2")
        'This will remove all line breaks and carriage returns from the html file.
        theaterhtml = Replace(theaterhtml, vbCr, "")
        ' Line breaks are removed so markers that span lines in the page still match.
        theaterhtml = Replace(theaterhtml, vbLf, "")

        'The following code grabs the names of each theater and places them in the asTheaterList() array to be used later.
        Do
            ' Each pass moves past the next name marker. When no marker is left the text becomes
            ' "N/A", which ends the loop.
            theaterhtml = Common.GetSubString(theaterhtml, "<br /><span class=""btxt"">", "")
            theaterURLSuffix = Common.GetSubString(theaterhtml, "", "</a></span>")
            currentline = Common.StripAnyHTML(theaterURLSuffix).Trim ' Strip out the html tags.
            If theaterURLSuffix <> "N/A" AndAlso theaterURLSuffix <> "" Then
                'To compare this to city locations, remove the subnames for each movie theater chain.
                'This section of code allows the user to select theaters of which all names are at the end of the city location road name.
                If currentline.ToString.ToLower.EndsWith(Common.CleanUpHtmlText(sPostalOrCityLocation).ToLower) = True Then
                    theaterURLSuffix = Common.CleanUpHtmlText(Common.GetSubString(theaterURLSuffix, "href=""", """"))
                    ' Only the text before " - " is kept as the name used for selection and
                    ' duplicate checks; a name without " - " is kept whole.
                    If InStr(currentline, " - ") > 0 Then currentline = Common.GetSubString(currentline, "", " - ") ' Get everything before the first part
                    ' Duplicate names are skipped, and both arrays grow together so one index
                    ' gives a name and its link.
                    If asTheaterList Is Nothing OrElse Common.ArraySearch(asTheaterList, currentline) = -1 Then
                        ReDim Preserve asTheaterList(Common.UpBound(asTheaterList, 1) + 1)
                        asTheaterList(Common.UpBound(asTheaterList, 1)) = currentline
                        ReDim Preserve asTheaterURLList(Common.UpBound(asTheaterURLList, 1) + 1)
                        asTheaterURLList(Common.UpBound(asTheaterURLList, 1)) = theaterURLSuffix
                    End If
                End If
            End If
            Threading.Thread.Sleep(5)
        Loop While theaterhtml <> "N/A"
    End Sub

    Public Function GetTheaterList() As String()
        Return asTheaterList
    End Function

    Public Function GetTheaterURLList() As String()
        Return asTheaterURLList
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Common.DeleteFileSpec(sTempFolderPath & "KamoHR-*.tmp")
    End Sub

End Class

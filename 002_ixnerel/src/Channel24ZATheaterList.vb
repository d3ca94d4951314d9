''' <summary>
''' Builds the list of theater names and their matching site codes for one area and date. The
''' constructor stores the area, date and temp folder in inherited fields, then calls
''' CreateTheaterList, which fills two parallel arrays. Callers then read those arrays through
''' GetTheaterList and GetTheaterCodeList, where index i of each belongs to the same theater.
''' Dispose deletes temp files that match a fixed file pattern.
''' </summary>
Public Class Channel24ZATheaterList
    Inherits Channel24_ZA_Common_Declarations
    Implements IDisposable

    ' Used for webrequest and receive parameters
    Private Const DATE_URL_FORMAT As String = "yyyy-MM-dd"

    Public Sub New(ByVal PostalOrCityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)

        ' Save the required location parameters.
        sPostalOrCityLocation = PostalOrCityLocation
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        ' Create the Theater List
        CreateTheaterList()
    End Sub

    Private Sub CreateTheaterList()
        ' Declare variables.
        Dim sDayTheaterListHtml As String
        Dim sTheaterCode As String
        Dim sTheater As String

        ' The cache is per area and date, so a second run for the same area and day skips both
        ' requests.
        If Not Common.FileExists(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) Then
            ' The showtimes page is saved to the cache file, read back and stripped of line breaks
            ' so that GetSubString markers can match across lines, then cut down to the area
            ' drop-down options.
            Common.SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://www.channel24.co.za/Content/Movies/Showtimes/", True)
            sDayTheaterListHtml = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
            sDayTheaterListHtml = Replace(sDayTheaterListHtml, vbCr, "")
            sDayTheaterListHtml = Replace(sDayTheaterListHtml, vbLf, "")
            sDayTheaterListHtml = Common.GetSubString(sDayTheaterListHtml, ">Area...</option>", "</select")

            ' This takes all the text before the option whose label is the area name, so the last
            ' option value in that text belongs to that area; "N/A" is the miss marker
            ' GetSubString returns throughout.
            Dim nRGID As String = Common.GetSubString(sDayTheaterListHtml, "", sPostalOrCityLocation & "</option")
            If nRGID <> "N/A" Then
                nRGID = Common.GetSubStringLastLast(nRGID, "<option value=""", """")
                ' The POST overwrites the same cache file with the region's theater list; if the
                ' area is not found, the file keeps the showtimes page instead.
                Common.SaveWebPageToFileWithPost(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://www.channel24.co.za/ajaxpro/TwentyFour.Sites.Channel.Code.MovieCinemaManagerAjax,ChannelSite.ashx", "{""RegionId"":""" & nRGID & """}", "", "X-AjaxPro-Method:GetListForRegion")
            End If
        End If

        sDayTheaterListHtml = Common.ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Common.CleanUpFileName(sPostalOrCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        sDayTheaterListHtml = Replace(sDayTheaterListHtml, vbCr, "")
        sDayTheaterListHtml = Replace(sDayTheaterListHtml, vbLf, "")

        Dim str As String
        ' Parsing runs only when the response carries the success flag; otherwise both arrays stay
        ' Nothing.
        If InStr(sDayTheaterListHtml, ",""success"":true") > 0 Then
            Do Until sDayTheaterListHtml = "N/A"
                ' Each pass moves past the next "<option value=", and the loop ends once no option
                ' remains and the text becomes "N/A".
                sDayTheaterListHtml = Common.GetSubString(sDayTheaterListHtml, "<option value=", "")
                str = Common.GetSubString(sDayTheaterListHtml, "", "</option>")
                If str <> "N/A" Then
                    sTheater = Common.CleanUpHtmlText(Common.GetSubString(str, ">", ""))
                    ' The name is the text after the first ">", and the code is the text between
                    ' single quotes, e.g. 'X12'>Name gives code X12.
                    sTheaterCode = Common.GetSubString(str, "'", "'>")

                    ' A name already in the list is skipped, and both arrays grow together, which
                    ' keeps the indexes of names and codes aligned.
                    If asTheaterList Is Nothing OrElse Common.ArraySearch(asTheaterList, sTheater) = -1 Then
                        ' Ok, this must be a new theater name.
                        ' expand the Theater list array
                        ReDim Preserve asTheaterList(Common.UpBound(asTheaterList, 1) + 1)
                        ' and add it.
                        asTheaterList(Common.UpBound(asTheaterList, 1)) = sTheater
                        ReDim Preserve asTheaterCodeList(Common.UpBound(asTheaterCodeList, 1) + 1)
                        asTheaterCodeList(Common.UpBound(asTheaterCodeList, 1)) = sTheaterCode
                    End If
                End If
                System.Threading.Thread.Sleep(5)
            Loop
        End If
    End Sub

    ''' <summary>
    ''' This returns Nothing if no theater was parsed.
    ''' </summary>
    Public Function GetTheaterList() As String()
        Return asTheaterList
    End Function

    Public Function GetTheaterCodeList() As String()
        Return asTheaterCodeList
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Common.DeleteFileSpec(sTempFolderPath & "C24za-*.tmp")
    End Sub

End Class

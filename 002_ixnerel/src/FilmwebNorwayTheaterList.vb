Imports System.Text.RegularExpressions

''' <summary>
''' Reads theater names and codes from the script that fills the theater arrays in the programme
''' page.
''' </summary>
Public Class FilmwebNorwayTheaterList
    Inherits Filmweb_Norway_Common_Declarations
    Implements IDisposable

#Region " Public Methods "

    '-----------------------------------------------------------------------
    Public Sub New( _
        ByVal CityLocation As String, _
        ByVal TargetDate As Date, _
        ByVal TempFolderPath As String)
        'This is the class constructor()
        'The CityLocation, TargetDate and
        '  TempFolderPath must be set properly otherwise,
        '  this class will not be able to do its job.
        '-------------------------------------------------------------------

        'Save parameters in memory for later use.
        sCityLocation = CityLocation
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        ' The list is built at construction, so both getters return filled arrays right away.
        CreateTheaterList()
        'End of NEW()
    End Sub

    Public Function GetTheaterList() As String()
        'This function is used to refresh the code
        '  from calling applications
        '-------------------------------------------------------------------
        Return asTheaterList
    End Function

    Public Function GetTheaterCodeList() As String()
        'This function is used to refresh the code
        '  from calling applications
        '-------------------------------------------------------------------
        Return asTheaterCodeList
    End Function

    Public Sub Dispose() Implements System.IDisposable.Dispose
        'This is the class destructor
        'Delete all temporary files in temp folder.
        '-------------------------------------------------------------------
        DeleteFileSpec(sTempFolderPath & "FilmwebNorway-*.tmp")
        'End of Class_TERMINATE()
    End Sub

#End Region

#Region " Private Methods "

    '-----------------------------------------------------------------------
    Private Sub CreateTheaterList()
        'Gather the list of all available theaters of the city
        '  together with their theater codes.
        '-------------------------------------------------------------------

        'Download the program page unless it is already saved
        If Not FileExists(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) Then
            SaveWebPageToFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://program.filmweb.no/kinoprogram/kinoprogram.aspx", True)
        End If

        Dim sHTML As Object = ReadTextFile(sTempFolderPath & THEATER_TEMP_NAME & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT)
        ' Only the body of AddTheatersToArray is parsed.
        sHTML = GetSubString(sHTML, "function AddTheatersToArray()", "</script>")

        Dim sEntry As Object
        Dim oRegex As Regex
        Dim sMarker As Object = "theaterNames["
        Do
            ' Each pass moves past the next "theaterNames[" marker; "N/A" means no entries are
            ' left and ends the loop.
            sHTML = GetSubString(sHTML, sMarker, "")
            If sHTML <> "N/A" Then
                ' An entry runs up to the "*1";" ending its unique id.
                sEntry = GetSubString(sHTML, "", "*1"";")
                Dim sCode As String
                Dim sName As String = GetSubString(sEntry, "] = """, """")
                sCode = GetSubString(sEntry, "theaterUniqueIds[", "")
                ' The end marker drops "*1", so it is put back: an id read as ABC becomes "ABC*1".
                sCode = GetSubString(sCode, " = """, "") & "*1"
                ' Theaters whose name lacks ", " plus the city are skipped; the kept name is the
                ' part before it.
                sName = GetSubString(sName, "", ", " & sCityLocation)
                If sName <> "N/A" Then
                    'Remove trailing numbers from the theater name
                    oRegex = New Regex("[0-9]+$")
                    If oRegex.IsMatch(sName) Then
                        sName = oRegex.Replace(sName, "")
                        sName = Trim(sName)
                    End If
                    oRegex = Nothing

                    If ArraySearch(asTheaterList, sName) < 0 Then
                        ReDim Preserve asTheaterList(UpBound(asTheaterList, 1) + 1)
                        asTheaterList(UpBound(asTheaterList, 1)) = sName
                    End If

                    If ArraySearch(asTheaterCodeList, sCode) < 0 Then
                        ReDim Preserve asTheaterCodeList(UpBound(asTheaterCodeList, 1) + 1)
                        asTheaterCodeList(UpBound(asTheaterCodeList, 1)) = sCode
                    End If
                End If
            End If
        Loop While sHTML <> "N/A"
    End Sub

#End Region

End Class

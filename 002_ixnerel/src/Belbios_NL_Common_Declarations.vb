''' <summary>
''' Holds the shared constants, the temp folder and theater array, and the routines that read the
''' Belbios city dropdown. BelbiosNLGetCityIndex downloads or reuses the city page, cuts out the
''' city select element and skips its first option. It then calls BelBiosNLGetOptionValue, which
''' takes one option off the front of the text per call, until a name matches regardless of case or
''' no option text comes back.
''' </summary>
Public Class Belbios_NL_Common_Declarations

    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[BelbiosNL]"

    Public sPostalOrCityLocation As String

    Public lCityIndex As Long

    'Constants holding the temporary file names(web pages) and extensions
    Public Const THEATER_TEMP_NAME As String = "BelbiosNL-TheaterList-"
    Public Const CITYLIST_TEMP_NAME As String = "BelbiosNL-CityList"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-belbios.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    'Declare a string containing the temp files location
    Public sTempFolderPath As String

    'Declare arrays that will store the theater related information
    Public asTheaterList() As String

    ''' <summary>
    ''' Reads the single option tag at the front of pstrData, returns its text and numeric value,
    ''' and moves pstrData on to the next option; it exits leaving the outputs untouched if the data
    ''' does not start with "&lt;option value=\"".
    ''' </summary>
    Public Sub BelBiosNLGetOptionValue(ByRef pstrData As Object, _
                                       ByRef pstrString As Object, _
                                       ByRef plngValue As Object)
        If Left(pstrData, 7) <> "<option" Then Exit Sub
        pstrData = Mid(pstrData, 9)
        If Left(pstrData, 7) <> "value=""" Then Exit Sub
        pstrData = Mid(pstrData, 8)
        Dim lngIndex As Integer
        lngIndex = InStr(pstrData, """")
        If lngIndex = 0 Then Exit Sub
        Dim strValue As String
        strValue = Left(pstrData, lngIndex - 1)
        ' Skips the closing quote and one more character; for "12\">Delft<option" the value is
        ' "12" and the data becomes "Delft<option".
        pstrData = Mid(pstrData, lngIndex + 2)
        If Left(pstrData, 20) = "selected=""selected"">" Then pstrData = Mid(pstrData, 21)
        If Left(pstrData, 9) = "selected>" Then pstrData = Mid(pstrData, 10).Trim()
        lngIndex = InStr(pstrData, "<option")
        ' With no later option but markup still left, no text is returned, so the caller sees an
        ' empty string and stops.
        If lngIndex = 0 And InStr(pstrData, "<") <> 0 Then Exit Sub
        If lngIndex = 0 Then
            pstrString = pstrData
        Else
            pstrString = Left(pstrData, lngIndex - 1)
        End If
        ' A value that is not numeric leaves plngValue as passed in, which the caller sets to 0.
        If IsNumeric(strValue) Then plngValue = Val(strValue)
        If lngIndex = 0 Then
            pstrData = ""
        Else
            pstrData = Mid(pstrData, lngIndex)
        End If
        pstrString = Replace(pstrString, "&#039;", "'")
        pstrString = Replace(pstrString, "&#233;", Chr(233))
        pstrString = Replace(pstrString, "&quot;", """")
    End Sub

    Public Function BelbiosNLGetCityIndex(ByVal lsTempFolderPath As String, _
                                          ByVal sCity As String) As Long

        ' -1 stays the result when the page has no city select or options, or when no name
        ' matches.
        BelbiosNLGetCityIndex = -1

        If Not FileExists(lsTempFolderPath & "BelbiosNL-CityList.tmp") Then _
            SaveWebPageToFile(lsTempFolderPath & "BelbiosNL-CityList.tmp", _
                              "http://www.belbios.nl/select.php?city=-1&itsme=0", True)

        Dim lcRes, lcIndex
        lcRes = ReadTextFile(lsTempFolderPath & "BelbiosNL-CityList.tmp")
        lcIndex = InStr(lcRes, "<select name=""city""")
        If lcIndex = 0 Then Exit Function

        lcRes = GetSubString(Mid(lcRes, lcIndex), "", "</select>")
        lcIndex = InStr(lcRes, "<option")
        If lcIndex = 0 Then Exit Function

        lcRes = Mid(lcRes, lcIndex)
        ' Searching from position 2 finds the second option, so the first one is never compared.
        lcIndex = InStr(2, lcRes, "<option")
        If lcIndex = 0 Then Exit Function

        lcRes = Mid(lcRes, lcIndex)

        Dim lcString
        Dim lcValue As Object

        Do
            lcString = ""
            lcValue = 0
            BelBiosNLGetOptionValue(lcRes, lcString, lcValue)
            If lcString = "" Then Exit Do
            If LCase(lcString) = LCase(sCity) Then
                BelbiosNLGetCityIndex = lcValue
                Exit Do
            End If
        Loop

        ' Only a lookup that reaches the loop deletes the list, so the next such call downloads it
        ' again; the early exits leave the file in place.
        DeleteFileSpec(lsTempFolderPath & "BelbiosNL-CityList.tmp")

    End Function

End Class

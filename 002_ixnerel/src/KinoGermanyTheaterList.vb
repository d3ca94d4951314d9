Imports System.Drawing
Imports System.IO

#Region " KinoGermanyTheaterList "

''' <summary>
''' Finds the chosen city's page on kino.de and reads the theater names and codes from its theater
''' select list. The page is cached in the temp folder per city and date.
''' </summary>
Public Class KinoGermanyTheaterList
    Inherits Kino_Germany_Common_Declarations
    Implements System.IDisposable

#Region " Declarations "
    '**********************************************************************
    '*  Private Constants
    '**********************************************************************
    Private Const DATE_URL_FORMAT As String = "ddMMyyyy"

#End Region


#Region " GetTheaterList "
    '***********************************************************************
    '*  Subroutine: KinoGermanyTheaterList
    '*        Date: 10/06/2005 10:17.02
    '*
    '* Description: Loads the theater list
    '*
    Public Sub New(ByVal CityLocation As String, ByVal TargetDate As Date, ByVal TempFolderPath As String)
        '-- Set our Passed Parameters
        sCityLocation = CityLocation
        dTargetDate = TargetDate
        sTempFolderPath = TempFolderPath

        '-- Create the Theater List
        CreateTheaterList()
    End Sub

    ''' <summary>
    ''' If this city's file for the date already exists, both downloads are skipped and the cached
    ''' file is parsed.
    ''' </summary>
    Private Sub CreateTheaterList()
        Dim sOption, sTemp1, sTemp5 As String

        '-- Download Web Site Unless it Already Exists
        If FileExists(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT) = False Then
            '-- Save the Web page into a file
            SaveWebPageToFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://www.kino.de/kinoprogramm/", "ISO-8859-1", False)

            '-- Read the Current Data File
            sTemp1 = ReadTextFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "ISO-8859-1")
            '-- Clean Up the File
            sTemp5 = sTemp1
            sTemp5 = Replace(sTemp5, vbCr, "")
            sTemp5 = Replace(sTemp5, vbLf, "")
            '-- Find our current city of choice
            sTemp5 = GetSubString(sTemp5, "", sCityLocation & "</a>")
            '-- Get the link to this cities theaters
            If sTemp5 <> "N/A" Then
                ' sTemp5 holds the page up to the city's link text. The link target is read from
                ' its href and is relative, which is why the host is added below.
                sTemp5 = GetSubStringLastFirst(sTemp5, "href=""", """")
                '-- Save the file again this time go to target theater location on our site
                SaveWebPageToFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "http://www.kino.de" & sTemp5, "ISO-8859-1", False)
            Else
                ' If the city is not found, both theater arrays stay unassigned.
                Exit Sub
            End If
        End If

        '-- Read the file into memory
        sTemp1 = ReadTextFileCodePage(sTempFolderPath & THEATER_TEMP_NAME & CleanUpFileName(sCityLocation) & "-" & Format(dTargetDate, DATE_FILE_FORMAT) & THEATER_TEMP_EXT, "ISO-8859-1")
        ' The theater options lie between the "Bitte Kino" prompt and "</select".
        sTemp1 = GetSubString(sTemp1, "Bitte Kino", "</select")

        '-----------------------------
        '-- Populate Theater Array
        '-----------------------------
        Do
            '-- Get the Actual Theater List
            sTemp5 = GetSubString(sTemp1, "<option", "</option")
            ' The raw option text is kept so the value attribute can be read after sTemp5 has been
            ' cut down to the name.
            sOption = sTemp5
            If sTemp5 <> "N/A" Then
                ' This removes the option just read, so the next pass finds the next one. Replace
                ' removes every identical copy, so a duplicated option is listed only once.
                sTemp1 = Replace(sTemp1, "<option" & GetSubString(sTemp1, "<option", "</option") & "</option", "")
            End If

            '-- Get the Actual Theater
            sTemp5 = GetSubString(sTemp5, ">", "")
            sTemp5 = Replace(sTemp5, "&nbsp;", "")
            ' "N/A" survives both steps above, so it ends the loop once no option is left.
            If sTemp5 <> "N/A" Then
                '-- Increase the Theater Array
                ReDim Preserve asTheaterList(UpBound(asTheaterList) + 1)
                asTheaterList(UpBound(asTheaterList)) = CleanUpHtmlText(sTemp5).Trim()

                '-- Get the Theater Code
                sOption = GetSubString(sOption, "value=""", """")
                '-- Increase the Theater Array
                ReDim Preserve asTheaterCodeList(UpBound(asTheaterCodeList) + 1)
                ' The name and code are appended in the same pass, so their indexes stay aligned.
                asTheaterCodeList(UpBound(asTheaterCodeList)) = sOption.Trim()
            End If
        Loop While sTemp5 <> "N/A"
    End Sub

    ''' <summary>
    ''' This returns the array itself, not a copy. It is Nothing if the city was not found.
    ''' </summary>
    Public Function GetTheaterList() As String()
        Return asTheaterList
    End Function

    Public Function GetTheaterCodeList() As String()
        Return asTheaterCodeList
    End Function
#End Region


#Region " IDisposable Members "
    '***********************************************************************
    '*  Function: Dispose
    '*        Date: 10/01/2005 02:15:10 PM
    '*
    '* Description: Implementation for the IDisposable interface.  Releases
    '*              the allocated resources.
    '*
    Public Sub Dispose() Implements System.IDisposable.Dispose
        '-- Delete Theater Temp Files
        DeleteFileSpec(sTempFolderPath & "KinoGermany-*.tmp")
    End Sub

#End Region

End Class

#End Region

' Holds constants and public fields for a BioGuidenSweden listings scraper to share: a log label,
' a theater sample size, temp-file naming, a file date format, and the city, target date, temp
' folder, theater list and city id.
Option Explicit On
Option Strict On

Public Class BioGuiden_Sweden_Common_Declarations
    Public Const DEBUG_ON As Boolean = False

    Public Const SOURCE_LABEL As String = "[BioGuidenSweden]"

    Public Const THEATER_SAMPLE_SIZE As Integer = 15

    Public Const THEATER_TEMP_NAME As String = "BioGuidenSweden-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"

    Public Const TEMP_FILE_EXT As String = "-filmweb.tmp"
    Public Const DATE_FILE_FORMAT As String = "MM-dd-yyy"
    Public sCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String
    Public asTheaterList() As String

    Public CityId As String
End Class

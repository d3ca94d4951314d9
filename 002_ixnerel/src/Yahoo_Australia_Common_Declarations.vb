''' <summary>
''' Holds the constants and shared fields for a Yahoo Australia source: a log label, temp-file name
''' parts, the file date format, and the location, target date, temp folder and theater list.
''' </summary>
Public Class Yahoo_Australia_Common_Declarations

    ' Debug
    Public Const DEBUG_ON As Boolean = False

    ' Yahoo Constants
    Public Const SOURCE_LABEL As String = "[YahooAustralia]"

    Public Const THEATER_TEMP_NAME As String = "YahooAustralia-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"

    Public Const TEMP_FILE_EXT As String = "-ya.tmp"

    ' Date
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String

    Public asTheaterList() As String

End Class

''' <summary>
''' Shared settings for the Singapore source: a debug flag, a log label, the parts and date format
''' used in temp file names, the location, the target date, the temp folder and the theater list.
''' </summary>
Public Class Yahoo_Singapore_Common_Declarations
    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[YahooSingapore]"

    Public Const THEATER_TEMP_NAME As String = "YahooSingapore-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-ya.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String

    Public asTheaterList() As String
End Class

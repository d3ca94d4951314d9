''' <summary>
''' Constants and per-instance fields for the North American listings source: its log label, the two
''' country names, a theatre sample size and the temp file prefix, suffixes and date format used to
''' name cached files.
''' </summary>
Public Class Yahoo_NorthAmerica_Common_Declarations

    'THEATER LIST
    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[YahooNorthAmerica]"

    Public Const UNITED_STATES As String = "United States"
    Public Const CANADA As String = "Canada"
    Public Const THEATER_SAMPLE_SIZE As Integer = 15
    Public Const THEATER_TEMP_NAME As String = "YahooNorthAmerica-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-yna.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    ''' <summary>
    ''' These public fields are inherited, so each derived object keeps its own location, date and
    ''' theatre list.
    ''' </summary>
    Public sCountry As String
    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String
    Public asTheaterList() As String

End Class

Public Class Yahoo_Italy_Common_Declarations

    'THEATER LIST
    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[YahooIT]"
    ''' <summary>
    ''' The theatre cache file is named "YahooIT-<location>yyyyMMdd.tmp", and the pages it is built
    ''' from are downloaded to "YahooIT-<location>yyyyMMdd-yu.tmp". The Dispose wildcards depend on
    ''' these prefixes and suffixes.
    ''' </summary>
    Public Const THEATER_TEMP_NAME As String = "YahooIT-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-yu.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"
    ''' <summary>
    ''' Indexed by DayOfWeek, where Sunday is 0, so the list must start with Domenica.
    ''' </summary>
    Public DaysOfWeek() As Object = _
        {"Domenica", "Lunedi", "Martedi", "Mercoledi", "Giovedi", "Venerdi", "Sabato"}

    Public sCountry As String
    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String
    Public asTheaterList() As String
End Class

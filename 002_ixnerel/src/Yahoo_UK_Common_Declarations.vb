' Constants and shared fields inherited by the Yahoo UK classes. The theater list fills
' asTheaterList, and the temp-name constants tie the cached file names together.
Option Explicit On
Public Class Yahoo_UK_Common_Declarations

    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[YahooUK]"
    Public Const THEATER_TEMP_NAME As String = "YahooUK-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-yu.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

#Region " Declarations "
    ''' <summary>
    ''' Indexed by DayOfWeek, in which Sunday is 0, to label days.
    ''' </summary>
    Public DaysOfWeek() = New Object() {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}
    Public sCountry As String
    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String
    Public asTheaterList() As String
#End Region

End Class

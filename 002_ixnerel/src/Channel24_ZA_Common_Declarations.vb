' Holds the constants and shared state for a listings source: the label for log lines, the name
' parts and date format for temp cache files, day and month abbreviations, and the location,
' target date, temp folder and theater name and code arrays.
Option Explicit On

Public Class Channel24_ZA_Common_Declarations

    'Debug constants
    Public Const DEBUG_ON As Boolean = False

    'Local constants
    Public Const SOURCE_LABEL = "[C24ZA]"

    Public Const THEATER_TEMP_NAME As String = "C24za-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-c24.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    'Local variables
    Public DaysOfWeek() = New Object() {"Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat"}
    Public Months() = New Object() {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}

    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String

    Public asTheaterList() As String
    Public asTheaterCodeList() As String
End Class

''' <summary>
''' Pairs fixed constants (a disabled debug flag, a source label, temp-file name parts and an
''' eight-digit year-month-day date format) with instance fields for a location, city index, temp
''' folder, day count and theater list.
''' </summary>
Public Class MSN_FR_Common_Declarations

    ' CONSTANTS
    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[MsnFR]"
    Public Const THEATER_TEMP_NAME As String = "MsnFR-TheaterList-"
    Public Const CITYLIST_TEMP_NAME As String = "MsnFR-CityList"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-msnfr.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    ' VARIABLES
    Public sPostalOrCityLocation As String
    Public lCityIndex As Long
    Public sTempFolderPath As String
    Public sNumDays As String
    Public asTheaterList() As String

End Class

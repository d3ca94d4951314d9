Public Class Cinebel_BE_Common_Declarations

    ' We require a an option to turn the debugging image on and off before going live.
    Public Const DEBUG_ON As Boolean = True

    ' Here we will identify this source.
    ' Used to flag log file entries and variables created for this source.
    Public Const SOURCE_LABEL As String = "[CinebelBE]"

    ' Use to cache the Theater List.
    Public Const THEATER_TEMP_NAME As String = "CinebelBE-TheaterList"
    ''' <summary>
    ''' Extension for the theater list cache. Per-theater and per-film pages use TEMP_FILE_EXT
    ''' instead.
    ''' </summary>
    Public Const THEATER_TEMP_EXT As String = ".tmp"

    ' Used to create temp files in the temp folder.
    Public Const TEMP_FILE_EXT As String = "-cinebel.tmp"
    ''' <summary>
    ''' Cache names join a prefix, the target date in this format and an extension, so cached pages
    ''' are reused only for the same day.
    ''' </summary>
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    ' These are used to define the current location being Mined.
    Public sPostalOrCityLocation As String
    Public sCityName As String
    Public lCityIndex As Long

    ' This is used to define where the temp folder is.
    Public sTempFolderPath As String

    ' This defines the number of days contained in the webadmin extracted website text
    Public sNumDays As String

    ' Used to hold the possible Theater List array.
    Public asTheaterList() As String

End Class

''' <summary>
''' Fields here are instance members, so every derived object keeps its own city, date, temp folder
''' and theater lists.
''' </summary>
Public Class Flicks_NZ_Common_Declarations

    'Additional Flicks NZ definitions
    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[FlicksNZ]"
    Public Const THEATER_TEMP_NAME As String = "FlicksNZ-TheaterList-"
    ''' <summary>
    ''' Kept apart from THEATER_TEMP_NAME so a date stamp can go between them in the file name.
    ''' </summary>
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-FlicksNZ.tmp"

    'Date formats will also be changed at a later date to allow internationalization.
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    'Common Movie Class Items
    'These items are impervious to errors during
    '  setting and cannot fail or bounds error.
    Public sCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String

    'this public variable is no longer being used
    Public sNumDays As String

    'Theater List & Theater Code List
    Public asTheaterList() As String
    Public asTheaterCodeList() As String

End Class

''' <summary>
''' Shared fields for the German theater list and movie grabber.
''' </summary>
Public Class Kino_Germany_Common_Declarations
    'Master Common Library of Declarations between TheaterList and Movie code files.

    'GLOBAL SETTINGS

    Public Const DEBUG_ON As Boolean = 0 'Set to one to print debug messages to the log file.

    'Set the following parameters for the grabber's data:
    Public Const SOURCE_LABEL As String = "[KinoGermany]" 'Set the source name.

    Public Const THEATER_TEMP_NAME As String = "KinoGermany-" 'Set the theater temp file name.
    Public Const THEATER_TEMP_EXT As String = ".tmp" 'Set the theater temp file extension.
    ''' <summary>
    ''' Only files with this suffix are removed by KinoGermany.Dispose.
    ''' </summary>
    Public Const TEMP_FILE_EXT = "-kg.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    'GLOBAL DECLARATIONS

    ' Specific Global variables for this grabber.

    Public sCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String

    ''' <summary>
    ''' Parallel arrays: the same index holds a theater's name and its program code.
    ''' </summary>
    Public asTheaterList(), asTheaterCodeList() As String

End Class

''' <summary>
''' Shared fields for the French theater list and movie grabber.
''' </summary>
Public Class AlloCine_FR_Common_Declarations

    Public Const THEATER_TEMP_NAME As String = "AlloCineFR-TheaterList-" 'Set the theater temp file name.
    ''' <summary>
    ''' Only files with this suffix are removed by AlloCineFR.Dispose.
    ''' </summary>
    Public Const TEMP_FILE_EXT = "-allocinefr.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    Public sCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String

    ''' <summary>
    ''' Parallel arrays: the same index holds a theater's name and its program code.
    ''' </summary>
    Public asTheaterList(), asTheaterCodeList() As String

End Class

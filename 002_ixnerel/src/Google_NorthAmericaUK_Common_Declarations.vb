''' <summary>
''' Holds constants and public fields for a Google source covering the United States, Canada and the
''' United Kingdom. The constants are a source label, the country names, a theater sample size of
''' 15, temp file name parts and extensions, and a yyyyMMdd date format. The fields are the country,
''' location, target date, temp folder and theater list.
''' </summary>
Public Class Google_NorthAmericaUK_Common_Declarations
    '***************************************************************
    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[GoogleNorthAmericaUK]"
    Public Const UNITED_STATES As String = "United States"
    Public Const CANADA As String = "Canada"
    Public Const UNITED_KINGDOM As String = "United Kingdom"
    Public Const THEATER_SAMPLE_SIZE As Integer = 15
    Public Const THEATER_TEMP_NAME As String = "GoogleNorthAmericaUK-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-gen.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"
    Public sCountry As String
    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String
    Public asTheaterList() As String
    '---------------------------------------------------------------
End Class

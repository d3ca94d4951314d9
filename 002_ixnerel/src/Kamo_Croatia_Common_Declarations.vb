''' <summary>
''' Shared constants and state for the Croatian listing source: its log label, temp-file name parts,
''' yyyyMMdd file-date format, Croatian weekday names (Sunday first) and month names, plus location,
''' target date, temp folder, theater names and URLs.
''' </summary>
Public Class Kamo_Croatia_Common_Declarations

    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[KamoIT]"
    Public Const THEATER_TEMP_NAME As String = "KamoHR-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-kc.tmp"

    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    Public DaysOfWeek() = {"Nedjelja", "Ponedjeljak", "Utorak", "Srijeda", "Četvrtak", "Petak", "Subota"}
    Public Months() = {"siječanj", "veljača", "ožujak", "travanj", "svibanj", "lipanj", "srpanj", "kolovoz", "rujan", "listopad", "studeni", "prosinac"}

    Public sPostalOrCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String
    Public asTheaterList() As String
    Public asTheaterURLList() As String


End Class

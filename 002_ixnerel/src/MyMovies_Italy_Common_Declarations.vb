Public Class MyMovies_Italy_Common_Declarations
	'Debug flags
	Public Const DEBUG_ON As Boolean = False
	Public Const SOURCE_LABEL = "[MyMoviesIT]"

	'Define file name patters used for the parser/site
	Public Const THEATER_TEMP_NAME = "MyMoviesIT-"
	Public Const THEATER_TEMP_EXT = ".tmp"
	Public Const TEMP_FILE_EXT = "-li.tmp"
	''' <summary>
	''' This date format makes temp file names sort by date.
	''' </summary>
	Public Const DATE_FILE_FORMAT = "yyyyMMdd"

	'References to commonly used static data
	Public sCountry, sPostalOrCityLocation As String, dTargetDate As Date, sTempFolderPath As String
	''' <summary>
	''' Index 0 is Sunday, matching .NET DayOfWeek numbering.
	''' </summary>
	Public DaysOfWeek() = {"Domenica", "Lunedi", "Martedi", "Mercoledi", "Giovedi", "Venerdi", "Sabato"}
	Public asTheaterList() As String

End Class

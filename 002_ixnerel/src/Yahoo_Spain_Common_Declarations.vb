''' <summary>
''' Supplies YahooSpain with its file-name parts and the shared fields its constructor fills and
''' GetMovieData reads: location, date, temp folder and theater list.
''' </summary>
Public Class Yahoo_Spain_Common_Declarations

  '********************************************************'
  'Things you can change, but should be fine as they are...'
  '********************************************************'
  Public Const DEBUG_ON As Boolean = False
  Public Const SOURCE_LABEL As String = "[YahooSpain]"
  Public Const THEATER_TEMP_NAME As String = "YahooSpain-"
  Public Const THEATER_TEMP_EXT As String = ".tmp"

  ''' <summary>
  ''' Film pages are cached under this suffix, and YahooSpain.Dispose deletes them with the
  ''' "*-ys.tmp" wildcard.
  ''' </summary>
  Public Const TEMP_FILE_EXT As String = "-ys.tmp"
    Public Const TEMP_FILE_EXT1 As String = "-ys1.tmp"
    Public Const TEMP_FILE_EXT2 As String = "-ys2.tmp"

  Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"
  '***************************
  Public sPostalOrCityLocation As String
  Public dTargetDate As Date
  Public sTempFolderPath As String

  Public asTheaterList() As String

End Class

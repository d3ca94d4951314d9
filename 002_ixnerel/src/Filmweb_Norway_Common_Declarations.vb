Imports System.IO

''' <summary>
''' Shared constants and public state for a sibling source.
''' </summary>
Public Class Filmweb_Norway_Common_Declarations

    ''' <summary>
    ''' Because this is a Const, any code that branches on it is fixed when the project is built.
    ''' </summary>
    Public Const DEBUG_ON As Boolean = False           '' CHANGE THIS VALUE FOR PRODUCTION ''

    '*****************************************************************
    '* IMPORTANT!!!
    '*
    '* VERSION TRACKING (MAJOR.MINOR.REVISION.BUILD)
    '*   e.g. 1.2.1.0 = Major(1), Minor(2), Revision(1), Build(0)
    '*   update AssemblyInfo for all versions (first param is the base version)
    '*
    '* MAJOR VERSION NUMBER INDICATES INTERFACE ALTERING CHANGES.
    '*       ONLY CHANGE THE MAJOR VERSION NUMBER WHEN THERE ARE MAJOR
    '*       INTERFACE ALTERING CHANGES THAT WILL EFFECT BACKWARDS COMPATIBILITY.
    '*       (I.E: ADDITIONS OF INITIALIZATION PROPERTIES, FUNCTIONS, ETC...
    '*       BASICALLY, WHAT EVER COULD IMPACT THE CALLING APPLICATION CODE)
    '*
    '* MINOR VERSION NUMBER INDICATES MINOR IMPLEMENTATION CHANGES/IMPROVEMENTS.
    '*       ADDITIONS TO THE GETMOVIENAMES, GETTHEATERNAMES AND GETMOVIEDATA
    '*       CAN CAUSE THIS CHANGE.
    '*       (I.E: ADDITION TO THE GETMOVIENAMES, GETTHEATERNAMES AND GETMOVIEDATA
    '*       THAT WILL FILE IN EXISTING INFORMAITON IN THE MEDIA/LOCATION LIBRARIES.)
    '*
    '* REVISION VERSION NUMBER INDICATES FILES/PAGE STRUCTURE CHANGES.
    '*       INDICATES WEBPAGE STRUCTURAL CHANGES.
    '*       CODE THAT MAKES USE OF AN OUTSIDE SOURCE (OFTEN THIS CHANGES DUE TO HTML 
    '*       CODE CHANGES ON A WEB-PAGE.) FILE STRUCTURE CHANGES CAN EFFECT THIS PUBLIC
    '*       INTERFACE WHEN MULTIPLE DATA ENTRIES IN THE SOURCE FILES ARE IN FACT THE SAME
    '*       DATA ENTRY. (For example, the same movie name is found in multiple rows of data
    '*       just to list what theaters are playing the movie.) The media library will expect this
    '*       to be consolidated into one record and multiple location records. Inconsintency 
    '*       detween these multiple data points CAN effact the interface returning invalid data.
    '*
    '* BUILD VERSION NUMBER INDICATES INITIAL PRODUCTION RELEASE/FIXES BEFORE RELEASE.
    '*       INDICATES FIXES TO CODE RELEASED TO PRODUCTION LABEL.
    '*       CHANGES DUE TO CODING ERRORS (I.E: TYPOS, LOGIC ETC...)
    '*       THINGS SUCH AS MISSING LOCATIONS MOVIES SHOULD BE HANDLED WITH A NEW BUILD NUMBER.
    '*****************************************************************

    Public Const SOURCE_LABEL As String = "[FilmwebNorway]"     '' CHANGE THIS VALUE FOR PRODUCTION ''

    Public Const THEATER_SAMPLE_SIZE As Integer = 15

    ''' <summary>
    ''' These form parts of cached temp file names. Changing them leaves any existing cached files
    ''' unused.
    ''' </summary>
    Public Const THEATER_TEMP_NAME As String = "FilmwebNorway-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-filmweb.tmp"
    ''' <summary>
    ''' This format gives fixed-width digits, for example "20140603" for 3 June 2014. Year, month
    ''' and day can therefore be read by position, and the text sorts in date order.
    ''' </summary>
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    ''' <summary>
    ''' These public fields can be changed by any caller between steps.
    ''' </summary>
    Public sCityLocation As String
    Public dTargetDate As Date
    Public sTempFolderPath As String

    Public asTheaterList() As String
    Public asTheaterCodeList() As String

End Class

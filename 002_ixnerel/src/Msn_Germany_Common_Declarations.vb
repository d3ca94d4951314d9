Imports System.Drawing
Imports System.IO

#Region " Msn_Germany_Common_Declarations "

''' <summary>
''' Shared state for the Msn Germany reader: the city, target date, temp folder and the parallel
''' theater name and code lists.
''' </summary>
Public Class Msn_Germany_Common_Declarations

#Region " Declarations "
    '**********************************************************************
    '*  Public Shared Constants
    '**********************************************************************
    Public Const DEBUG_ON As Boolean = False
    Public Const SOURCE_LABEL As String = "[MsnGermany]"
    ''' <summary>
    ''' The theater file name is this prefix, the city, the date as yyyyMMdd and THEATER_TEMP_EXT,
    ''' so Berlin on 1 Oct 2005 gives "MsnGermany-Berlin20051001.tmp".
    ''' </summary>
    Public Const THEATER_TEMP_NAME As String = "MsnGermany-"
    Public Const THEATER_TEMP_EXT As String = ".tmp"
    Public Const TEMP_FILE_EXT As String = "-mg.tmp"
    Public Const DATE_FILE_FORMAT As String = "yyyyMMdd"

    '**********************************************************************
    '*  Public Variables
    '**********************************************************************
    Public sCityLocation As String          ' City location name
    Public dTargetDate As Date              ' Target Date in Local Format
    Public sTempFolderPath As String        ' Temp path

    Public asTheaterList() As String        ' List of valid theaters
    Public asTheaterCodeList() As String    ' List of valid theater codes

#End Region


End Class

#End Region

' Runs as a console program that reads an XML configuration, checks its folders and values, and
' confirms internet access. It then either refreshes the theater lists stored in the locations XML
' file, or collects showtimes for every country listed there into one MediaLibrary. After the
' per-country pass it adds extra details, posters, backdrops and trailers, optionally removes
' stale media files, and saves the library to the configured XML and schema files. All settings
' live in module-level strings that ReadConfigFile fills and every later step reads, so it must
' run first. GetCountryMovieData can overwrite the English-media and extra-details flags that
' GetGeneralMovieData reads afterwards, so the country loop must finish before the general step.
Imports ixnerel.Common

Module ixnerel

    'Variables
    Private sLocationFile, sLogFile, sTempFolder, sNumDays, sDownloadExtraDetails, sDownloadExtraDetailsTMDB, sDownloadFanart, sPosterFolder, sPosterQuality, sTrailerFolder, _
            sTrailerQuality, sRemoveOldMedia, sBackdropFolder, sPreferEnglishPosters, sPreferEnglishTrailers, sXmlDataFile, sXmlSchemaDataFile As String
    ' The English media flags as configured; countries turn sPreferEnglish* on for the general media only.
    Private sConfigPreferEnglishPosters, sConfigPreferEnglishTrailers As String
    ''' <summary>
    ''' Downloader instances are kept at module level. Each is created, used and disposed inside one
    ''' branch of UpdateTheaters, GetCountryMovieData or GetGeneralMovieData, and is replaced by a
    ''' new instance the next time that branch runs.
    ''' </summary>
    Private oCinebelBE As CinebelBE, oCinebelBETheaterList As CinebelBETheaterList, oBelbiosNL As BelbiosNL, oBelbiosNLTheaterList As BelbiosNLTheaterList, _
            oFilmwebNorway As FilmwebNorway, oFilmwebNorwayTheaterList As FilmwebNorwayTheaterList, oAlloCineFR As AlloCineFR, oAlloCineFRTheaterList As AlloCineFRTheaterList, _
            oKinoGermany As KinoGermany, oKinoGermanyTheaterList As KinoGermanyTheaterList, oYahooAustralia As YahooAustralia, oYahooAustraliaTheaterList As YahooAustraliaTheaterList, _
            oMyMoviesItaly As MyMoviesItaly, oMyMoviesItalyTheaterList As MyMoviesItalyTheaterList, oGoogleNorthAmericaUK As GoogleNorthAmericaUK, oGoogleNorthAmericaUKTheaterList As GoogleNorthAmericaUKTheaterList, _
            oYahooSingapore As YahooSingapore, oYahooSingaporeTheaterList As YahooSingaporeTheaterList, oYahooSpain As YahooSpain, oYahooSpainTheaterList As YahooSpainTheaterList, _
            oBioGuidenSweden As BioGuidenSweden, oBioGuidenSwedenTheaterList As BioGuidenSwedenTheaterList, oFlicksNZ As FlicksNZ, oFlicksNZTheaterList As FlicksNZTheaterList, _
            oKamoHR As KamoCroatia, oKamoHRTheaterList As KamoCroatiaTheaterList, oC24ZA As Channel24ZA, oC24ZATheaterList As Channel24ZATheaterList, _
            oAppleTrailers As AppleTrailers, oBiosAgendaPosters As BiosAgendaPosters, oSFPostersTrailers As SFPostersTrailers, oFilmAffinityTrailers As FilmAffinityTrailers, _
            oComingSoonTrailers As CSTrailers, oIMDB As IMDB, oTMDB As TMDB, oImpaPosters As ImpaPosters, oMovieListTrailers As MovieListTrailers
    ''' <summary>
    ''' Holds the sixteen country names that the Select Case blocks in UpdateTheaters and
    ''' GetCountryMovieData each handle. Only Country values equal to one of these reach a
    ''' downloader: exactly as written in UpdateTheaters, and after proper-casing in
    ''' GetCountryMovieData.
    ''' </summary>
    Private COUNTRY_LIST As Object() = {AUSTRALIA, BELGIUM, CANADA, CROATIA, FRANCE, GERMANY, ITALY, NETHERLANDS, NEW_ZEALAND, NORWAY, SINGAPORE, _
                                        SPAIN, SOUTH_AFRICA, SWEDEN, UNITED_KINGDOM, UNITED_STATES}
    ''' <summary>
    ''' XPath pieces for the locations file. A country's node is selected with a predicate on its
    ''' Country child, for example /LocationList/LocationDetails[Country='Spain']/Active.
    ''' </summary>
    Const XML_LOCATION_ROOT As String = "/LocationList/LocationDetails"
    Const XML_COUNTRY_NAME As String = "Country"
    Const XML_LOCATIONS_LIST As String = "Locations"
    Const XML_THEATERS_ACTIVE As String = "Active"
    Const XML_THEATERS_INACTIVE As String = "Inactive"
    ''' <summary>
    ''' Main passes the same tags to DeleteOldMediaFiles that the downloaders receive, pairing each
    ''' tag with its folder: image with posters, location with trailers, and Backdrop with
    ''' backdrops.
    ''' </summary>
    Const POSTER_IMAGE_TAG As String = "image"
    Const BACKDROP_TAG As String = "Backdrop"
    Const TRAILER_MOVIE_TAG As String = "location"
    Const IMDB_TAG As String = "IMDB"
    ''' <summary>
    ''' Separator for the multi-value fields of the locations file. Locations and Active hold
    ''' pipe-joined lists such as "2000|2010" that Split turns into arrays.
    ''' </summary>
    Const DB_DELIMITER As String = "|"
    Public Const APP_NAME As String = "MovieTimes - Stand Alone"
    Public Const APP_VERSION As String = "4.5.8"

    'Constants
    Const AUSTRALIA As String = "Australia"
    Const BELGIUM As String = "Belgium"
    Const CANADA As String = "Canada"
    Const CROATIA As String = "Croatia"
    Const FRANCE As String = "France"
    Const GERMANY As String = "Germany"
    Const ITALY As String = "Italy"
    Const NETHERLANDS As String = "Netherlands"
    Const NEW_ZEALAND As String = "New Zealand"
    Const NORWAY As String = "Norway"
    Const SINGAPORE As String = "Singapore"
    Const SPAIN As String = "Spain"
    Const SOUTH_AFRICA As String = "South Africa"
    Const SWEDEN As String = "Sweden"
    Const UNITED_KINGDOM As String = "United Kingdom"
    Const UNITED_STATES As String = "United States"
    ''' <summary>
    ''' Quality names are compared case-sensitively, and ReadConfigFile rewrites the configured text
    ''' into these exact spellings before validating it. Posters accept only None, Low and High;
    ''' trailers accept all ten. With the Stream variants, trailers are not downloaded as files.
    ''' </summary>
    Const QUALITY_NONE As String = "None"
    Const QUALITY_LOW_STREAM As String = "StreamLow"
    Const QUALITY_LOW As String = "Low"
    Const QUALITY_MEDIUM_STREAM As String = "StreamMedium"
    Const QUALITY_MEDIUM As String = "Medium"
    Const QUALITY_HIGH_STREAM As String = "StreamHigh"
    Const QUALITY_HIGH As String = "High"
    Const QUALITY_HD480 As String = "HD480"
    Const QUALITY_HD720 As String = "HD720"
    Const QUALITY_HD1080 As String = "HD1080"

    ''' <summary>
    ''' Entry point: parses the arguments, loads and checks the configuration, opens the log, and
    ''' stops with a console message at the first failed step. The remaining work runs in one of two
    ''' modes, chosen by the /UpdateTheatersOnly switch.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()

        Dim sConfigFile, sArg As String
        Dim sParams() As String
        Dim bUpdateTheaters, bStatus As Boolean
        Dim oLogFile As LogFile
        Dim oMediaLibrary As MediaLibrary
        Dim oXmlDataFile As XmlDataFile

        sConfigFile = ""
        bUpdateTheaters = False

        Console.WriteLine(APP_NAME & ", Version " & APP_VERSION)
        Console.WriteLine()

        'Check .NET string method
        'Also, if running from a network drive, this makes sure all .NET permissions are set
        If Not DotNetValid() Then
            Console.WriteLine("ERROR: There was a problem calling a Microsoft .NET function.")
            Console.WriteLine()
            Console.WriteLine("This may be because Microsoft .NET is not installed on this system or")
            Console.WriteLine("because you may be running this from a network drive and did not set")
            Console.WriteLine("necessary .NET permissions.")
            Console.WriteLine()
            Exit Sub
        End If

        'Get command line params
        sParams = Environment.GetCommandLineArgs

        'Read the command line params
        If UpBound(sParams, 1) > 0 Then
            For Each sArg In sParams
                ' Skips the program path. Every other argument is either the theater switch or,
                ' through Case Else, the configuration path, so when several non-switch arguments
                ' are given the last one wins.
                If sArg <> sParams(0) Then
                    Select Case LCase(sArg)
                        Case LCase("/UpdateTheatersOnly")
                            bUpdateTheaters = True
                        ' The short form of the switch is its first two characters, "/u". Both
                        ' sides are lower-cased, so "/U" and "/UPDATETHEATERSONLY" match too.
                        Case Left(LCase("/UpdateTheatersOnly"), 2)
                            bUpdateTheaters = True
                        Case Else
                            sConfigFile = sArg
                    End Select
                End If
            Next
        End If

        ' A help request arrives through Case Else as if it were the configuration path, which is
        ' why it is tested here.
        If sConfigFile = "/?" Or sConfigFile = "?" Then
            Console.WriteLine("Usage: ixnerel.exe [xml config file path] [/UpdateTheatersOnly|" & Left("/UpdateTheatersOnly", 2) & "]")
            Console.WriteLine()
            Console.WriteLine("/UpdateTheatersOnly - Update theater listings in the locations xml file only.")
            Exit Sub
        End If

        'Check for config file
        Console.WriteLine("Locating config file...")
        ' Without a path argument, the file config.xml in the current working directory is used.
        If sConfigFile = "" Then sConfigFile = Environment.CurrentDirectory & "\config.xml"
        If Not FileExists(sConfigFile) Then
            Console.WriteLine("Error: Unable to locate " & Chr(34) & sConfigFile & Chr(34) & " configuration file.")
            Exit Sub
        End If
        Console.WriteLine("Found: " & sConfigFile)
        Console.WriteLine()

        'Read config file
        Console.WriteLine("Reading config file...")
        ' ReadConfigFile both validates and fills the module-level settings, so nothing below may
        ' read a setting before this call succeeds.
        bStatus = ReadConfigFile(sConfigFile)
        If Not bStatus Then
            Console.WriteLine("Error in " & Chr(34) & sConfigFile & Chr(34) & " configuration file.")
            Exit Sub
        End If

        'Initialize log file
        Console.WriteLine("Logging activity: " & sLogFile)
        Console.WriteLine()
        oLogFile = New LogFile(sLogFile, True)
        oLogFile.AddEntry(APP_NAME & " (" & APP_VERSION & ")")
        oLogFile.AddEntry("")
        oLogFile.AddEntry(Format(Today, "MMM d, yyyy") & " @ " & Format(Now, "hh:mm:ss tt"))
        oLogFile.AddEntry("")

        'Save configuration settings in log file
        oLogFile.AddEntry("[SETTINGS] " & sLocationFile)
        oLogFile.AddEntry("[SETTINGS] " & sLogFile)
        oLogFile.AddEntry("[SETTINGS] " & sTempFolder)
        oLogFile.AddEntry("[SETTINGS] " & sNumDays)
        oLogFile.AddEntry("[SETTINGS] " & sDownloadExtraDetails)
        oLogFile.AddEntry("[SETTINGS] " & sDownloadExtraDetailsTMDB)
        oLogFile.AddEntry("[SETTINGS] " & sDownloadFanart)
        oLogFile.AddEntry("[SETTINGS] " & sPosterFolder)
        oLogFile.AddEntry("[SETTINGS] " & sPosterQuality)
        oLogFile.AddEntry("[SETTINGS] " & sTrailerFolder)
        oLogFile.AddEntry("[SETTINGS] " & sTrailerQuality)
        oLogFile.AddEntry("[SETTINGS] " & sBackdropFolder)
        oLogFile.AddEntry("[SETTINGS] " & sRemoveOldMedia)
        oLogFile.AddEntry("[SETTINGS] " & sXmlDataFile)
        oLogFile.AddEntry("[SETTINGS] " & sXmlSchemaDataFile)
        oLogFile.AddEntry("")

        'Save list of locations in log file
        oLogFile.AddEntry("[SETTINGS] " & sLocationFile & ":")
        oLogFile.AddEntry("-------------------------")
        ' Copies the whole locations file into the log, showing which countries, locations and
        ' theaters were requested.
        oLogFile.AddEntry(ReadTextFile(sLocationFile))
        oLogFile.AddEntry("-------------------------")
        oLogFile.AddEntry("")

        'Check for connection
        If Not InternetConnectionDetected(oLogFile) Then
            Console.WriteLine("An error has occurred, please see log file.")
            Exit Sub
        End If

        'Update theater names in locations file only, if necessary
        '-------------------------------------------------------------------------------
        If bUpdateTheaters Then
            Console.WriteLine("Updating theater names only, please wait...")
            Console.WriteLine()

            ' In this mode only the Active and Inactive lists of the locations file are rewritten;
            ' no media library is built or saved.
            bStatus = UpdateTheaters(oLogFile)
            If Not bStatus Then
                Console.WriteLine("An error has occurred, please see log file.")
                Exit Sub
            End If
        Else
            Console.WriteLine("Downloading requested information, please wait...")
            Console.WriteLine()

            'Create an xml data object
            oLogFile.AddEntry("Reading: " & sLocationFile & "...")
            ' The locations file was already checked as well-formed, and possibly repaired, by
            ' ReadConfigFile.
            oXmlDataFile = New XmlDataFile(sLocationFile, "")
            oLogFile.AddEntry("Completed.")
            oLogFile.AddEntry("")

            'Create movie media library object
            oMediaLibrary = New MediaLibrary()

            'Search for movie times in all selected countries and selected theaters
            '----------------------------------------------------------------------------
            Dim sCountryArray As String() = oXmlDataFile.GetElementValues(XML_LOCATION_ROOT, XML_COUNTRY_NAME)
            Dim sCountryElement As String
            Dim sLocationsValue As String
            Dim sTheatersActiveValue As String

            For Each sCountryElement In sCountryArray
                sLocationsValue = oXmlDataFile.GetElementValue(XML_LOCATION_ROOT & "[" & XML_COUNTRY_NAME & "='" & sCountryElement & "']" & "/" & XML_LOCATIONS_LIST)
                sTheatersActiveValue = oXmlDataFile.GetElementValue(XML_LOCATION_ROOT & "[" & XML_COUNTRY_NAME & "='" & sCountryElement & "']" & "/" & XML_THEATERS_ACTIVE)

                ' A failing country, such as one with no locations or no active theaters, ends the
                ' run before the general step and before anything is saved.
                bStatus = GetCountryMovieData(oLogFile, oMediaLibrary, sCountryElement, sLocationsValue, sTheatersActiveValue)
                If Not bStatus Then
                    Console.WriteLine("An error has occurred, please see log file.")
                    Exit Sub
                End If
            Next

            'Get general movie data
            GetGeneralMovieData(oLogFile, oMediaLibrary)

            'Remove old media files if config file is setup to do so
            '----------------------------------------------------------------------
            If sRemoveOldMedia Then
                oMediaLibrary.DeleteOldMediaFiles(oLogFile, POSTER_IMAGE_TAG, sPosterFolder)
                oMediaLibrary.DeleteOldMediaFiles(oLogFile, TRAILER_MOVIE_TAG, sTrailerFolder)
                oMediaLibrary.DeleteOldMediaFiles(oLogFile, BACKDROP_TAG, sBackdropFolder)
            End If

            'Save data to xml file
            oMediaLibrary.SaveMediaLibraryXML(oLogFile, sXmlDataFile, sXmlSchemaDataFile)
        End If

        'Done
        '----------------------------------------------------------------------------
        oLogFile.AddEntry("Completed.")
        Console.WriteLine("Completed.")

    End Sub

    ''' <summary>
    ''' Reads each setting under /ConfigurationSettings into the module fields, normalises quality
    ''' names and folder paths, creates missing folders, repairs bare ampersands in the locations
    ''' file, and validates the values. Returns False on the first problem, printing a reason to the
    ''' console in some cases; some invalid optional values are instead replaced by defaults. A
    ''' malformed configuration file or a missing locations file ends at the final Return False.
    ''' </summary>
    Public Function ReadConfigFile(sConfigFileName As String) As Boolean

        Dim oXmlDataFile As XmlDataFile
        Dim sData As String
        Dim nData As Byte
        Dim bData As Boolean

        'Create xml data file object
        oXmlDataFile = New XmlDataFile(sConfigFileName, "")

        'Check to see if this is a well formed xml file
        If oXmlDataFile.IsWellFormedXml Then
            sLocationFile = oXmlDataFile.GetElementValue("/ConfigurationSettings/LocationFile")
            sLogFile = oXmlDataFile.GetElementValue("/ConfigurationSettings/LogFile")
            sTempFolder = oXmlDataFile.GetElementValue("/ConfigurationSettings/TempFolder")
            sNumDays = oXmlDataFile.GetElementValue("/ConfigurationSettings/NumberOfDays")
            sDownloadExtraDetails = oXmlDataFile.GetElementValue("/ConfigurationSettings/DownloadExtraDetails")
            sDownloadExtraDetailsTMDB = oXmlDataFile.GetElementValue("/ConfigurationSettings/DownloadExtraDetailsTMDB")
            sDownloadFanart = oXmlDataFile.GetElementValue("/ConfigurationSettings/DownloadFanArt")
            sPosterFolder = oXmlDataFile.GetElementValue("/ConfigurationSettings/PosterFolder")
            sBackdropFolder = oXmlDataFile.GetElementValue("/ConfigurationSettings/BackDropFolder")
            sPreferEnglishPosters = oXmlDataFile.GetElementValue("/ConfigurationSettings/PreferEnglishPosters")
            sPreferEnglishTrailers = oXmlDataFile.GetElementValue("/ConfigurationSettings/PreferEnglishTrailers")

            'Make sure Poster Quality is match with the one in the array
            sPosterQuality = oXmlDataFile.GetElementValue("/ConfigurationSettings/PosterQuality")
            ' Proper-casing maps "high" or "HIGH" to "High" so the case-sensitive check below
            ' matches. Trimming removes padding, so " low " becomes "Low".
            sPosterQuality = StrConv(sPosterQuality, VbStrConv.ProperCase, 0).Trim()    'Remove leading and trailing spaces just in case

            'Make sure Trailer Quality is match with the one in the array
            sTrailerFolder = oXmlDataFile.GetElementValue("/ConfigurationSettings/TrailerFolder")
            sTrailerQuality = oXmlDataFile.GetElementValue("/ConfigurationSettings/TrailerQuality")
            ' Proper-casing alone turns "low", "medium", "high" and "none" into the constant
            ' spellings. The mixed-case names need the lookup below, because proper-casing yields
            ' "Streamlow" or "Hd720".
            sTrailerQuality = StrConv(sTrailerQuality, VbStrConv.ProperCase, 0)

            ' Compares trimmed lower-case text, so " hd1080" and "HD1080" both become "HD1080";
            ' values not listed keep their proper-cased form.
            Select Case LCase(sTrailerQuality).Trim()    'Remove leading and trailing spaces just in case
                Case LCase(QUALITY_LOW_STREAM)
                    sTrailerQuality = QUALITY_LOW_STREAM
                Case LCase(QUALITY_MEDIUM_STREAM)
                    sTrailerQuality = QUALITY_MEDIUM_STREAM
                Case LCase(QUALITY_HIGH_STREAM)
                    sTrailerQuality = QUALITY_HIGH_STREAM
                Case LCase(QUALITY_HD480)
                    sTrailerQuality = QUALITY_HD480
                Case LCase(QUALITY_HD720)
                    sTrailerQuality = QUALITY_HD720
                Case LCase(QUALITY_HD1080)
                    sTrailerQuality = QUALITY_HD1080
            End Select

            sRemoveOldMedia = oXmlDataFile.GetElementValue("/ConfigurationSettings/RemoveOldMedia")
            sXmlDataFile = oXmlDataFile.GetElementValue("/ConfigurationSettings/XmlDataFile")
            sXmlSchemaDataFile = oXmlDataFile.GetElementValue("/ConfigurationSettings/XmlSchemaDataFile")

            oXmlDataFile = Nothing

            'Make sure the temp folder ends with "\"
            If Right(sTempFolder, 1) <> "\" Then sTempFolder = sTempFolder & "\"

            'Check to make sure the necessary folders exists
            If Not FolderValid(sTempFolder) Then Return False
            ' Empty optional flags default to "False". The two English flags are then copied to
            ' the sConfig fields before any country can overwrite the working ones.
            If sDownloadFanart = "" Then sDownloadFanart = "False"    'By default, set to false
            If sPreferEnglishPosters = "" Then sPreferEnglishPosters = "False"    'By Default it is set to false
            If sPreferEnglishTrailers = "" Then sPreferEnglishTrailers = "False"    'By Default it is set to false
            sConfigPreferEnglishPosters = sPreferEnglishPosters
            sConfigPreferEnglishTrailers = sPreferEnglishTrailers
            ' The same trailing-backslash rule applies to the poster and trailer folders, which
            ' are required and are created if missing.
            If Right(sPosterFolder, 1) <> "\" Then sPosterFolder = sPosterFolder & "\"
            If Not FolderValid(sPosterFolder) Then Return False
            If Right(sTrailerFolder, 1) <> "\" Then sTrailerFolder = sTrailerFolder & "\"
            If Not FolderValid(sTrailerFolder) Then Return False

            'The backdrop folder is optional; without it fan art is not downloaded
            If sBackdropFolder <> "" Then
                If Right(sBackdropFolder, 1) <> "\" Then sBackdropFolder = sBackdropFolder & "\"
                If Not FolderValid(sBackdropFolder) Then Return False
            Else
                sDownloadFanart = "False"
            End If

            'Check to see if the location file exists and is a valid XML file.
            If FileExists(sLocationFile) Then
                oXmlDataFile = New XmlDataFile(sLocationFile, "")
                If Not oXmlDataFile.IsWellFormedXml Then
                    oXmlDataFile = Nothing

                    'Check to see if you can write to the file
                    If CanWriteToFile(sLocationFile) Then
                        sData = ReadTextFile(sLocationFile)

                        'Fix the file if any reserved characters (.ie & = &amp;) is not converted into its entity
                        sData = Replace(sData, "&amp;", "&")
                        sData = Replace(sData, "&", "&amp;")

                        'Write back the string to the file
                        WriteTextFile(sLocationFile, True, sData)
                    End If

                    'Still got bad xml file
                    oXmlDataFile = New XmlDataFile(sLocationFile, "")
                    If Not oXmlDataFile.IsWellFormedXml Then Return False
                End If
                oXmlDataFile = Nothing

                'Make sure the log and xml movie data file location has the necessary permissions
                If Not CanWriteToFile(sLogFile) Then Return False
                If Not CanWriteToFile(sXmlDataFile) Then Return False
                If Not CanWriteToFile(sXmlSchemaDataFile) Then Return False

                'Check to see if the values are appropriate
                Try
                    'Check NumDays
                    nData = CByte(sNumDays)
                    If nData <= 0 Then Return False
                Catch ex As Exception
                    Return False
                End Try
                ' The assignment converts the string to Boolean and throws unless it is Boolean
                ' text such as "True" or "false". Instead of failing, an invalid value falls back
                ' to "True".
                Try
                    'Check DL Extra Details
                    bData = sDownloadExtraDetails
                Catch ex As Exception
                    sDownloadExtraDetails = "True"
                End Try
                ' Same conversion test as above, but an invalid value falls back to "False".
                Try
                    'Check DL Extra Details for TMDB
                    bData = sDownloadExtraDetailsTMDB
                Catch ex As Exception
                    sDownloadExtraDetailsTMDB = "False"
                End Try

                'Check Poster quality
                Select Case sPosterQuality
                    Case QUALITY_NONE, QUALITY_LOW, QUALITY_HIGH
                    Case Else : Return False
                End Select

                'Check Trailer quality
                Select Case sTrailerQuality
                    Case QUALITY_NONE, QUALITY_LOW_STREAM, QUALITY_LOW, QUALITY_MEDIUM_STREAM, QUALITY_MEDIUM, QUALITY_HIGH_STREAM, QUALITY_HIGH, QUALITY_HD480, QUALITY_HD720, QUALITY_HD1080
                    Case Else : Return False
                End Select

                'Check RemoveOldFiles
                Try
                    bData = sRemoveOldMedia
                Catch ex As Exception
                    Return False
                End Try

                'Check for invalid combination of poster, trailer and backdrop folder relating to RemoveOldMedia setting
                If sRemoveOldMedia Then
                    ' The folders already end in a backslash, so each is compared with the current
                    ' directory plus one.
                    If sPosterFolder = Environment.CurrentDirectory & "\" Or sTrailerFolder = Environment.CurrentDirectory & "\" Or sBackdropFolder = Environment.CurrentDirectory & "\" Then
                        Console.WriteLine()
                        Console.WriteLine("Invalid combination: " & GetSubStringLastFirst("/ConfigurationSettings/PosterFolder", "/", "") & ", " & GetSubStringLastFirst("/ConfigurationSettings/TrailerFolder", "/", "") & " and " & GetSubStringLastFirst("/ConfigurationSettings/BackDropFolder", "/", "") & " cannot point to the program folder with " & GetSubStringLastFirst("/ConfigurationSettings/RemoveOldMedia", "/", "") & " enabled.")
                        Console.WriteLine()
                        Return False
                    Else
                        ' A path such as "D:" has already become "D:\" above, so it is caught by
                        ' the ":\" test.
                        If Right(sPosterFolder, 2) = ":\" Or Right(sPosterFolder, 1) = ":" Or Right(sTrailerFolder, 2) = ":\" Or Right(sTrailerFolder, 1) = ":" Or Right(sBackdropFolder, 2) = ":\" Then
                            Console.WriteLine()
                            Console.WriteLine("Invalid combination: " & GetSubStringLastFirst("/ConfigurationSettings/PosterFolder", "/", "") & ", " & GetSubStringLastFirst("/ConfigurationSettings/TrailerFolder", "/", "") & " and " & GetSubStringLastFirst("/ConfigurationSettings/BackDropFolder", "/", "") & " cannot point to a root folder with " & GetSubStringLastFirst("/ConfigurationSettings/RemoveOldMedia", "/", "") & " enabled.")
                            Console.WriteLine()
                            Return False
                        End If
                    End If
                End If

                'Return True when everything checks out.
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Creates the folder when it is missing and then requires write access. Errors go to the
    ''' console because the log file is not yet open when ReadConfigFile calls this.
    ''' </summary>
    Public Function FolderValid(sFolderName As String) As Boolean
        'Check to see if the folder exists, if not, create it.
        If Not FolderExists(sFolderName) Then
            CreateFolder(sFolderName)
            If Not FolderExists(sFolderName) Then
                Console.WriteLine("Error: Could not create " & Chr(34) & sFolderName & Chr(34) & ". Please check file path and try again.")
                Console.WriteLine()
                Return False
            End If
        End If

        'Check to make sure we can write to the folder.  If we can't then return false.
        If Not CanWriteToFolder(sFolderName) Then
            Console.WriteLine("Error: Unable to write to " & Chr(34) & sFolderName & Chr(34) & ".")
            Console.WriteLine()
            Return False
        End If
        Return True
    End Function

    Public Function InternetConnectionDetected(ByRef oLogFile As LogFile) As Boolean
        oLogFile.AddEntry("Checking for internet connection ...")

        ' Connectivity is judged only by whether the fetched page was saved to disk; the temporary
        ' file is removed at once.
        SaveWebPageToFile(sTempFolder & "InternetCheck.tmp", "http://www.google.com/webhp?hl=en", True)
        If FileExists(sTempFolder & "InternetCheck.tmp") Then
            DeleteFileSpec(sTempFolder & "InternetCheck.tmp")
            oLogFile.AddEntry("Internet connection found.")
            oLogFile.AddEntry("")
            InternetConnectionDetected = True
        Else
            oLogFile.AddEntry("Error: Internet connection not detected.")
            InternetConnectionDetected = False
        End If
    End Function

    ''' <summary>
    ''' Rebuilds, for each country in the locations file, the Active and Inactive theater lists from
    ''' the theaters now listed for its locations. Active theaters no longer found are dropped, and
    ''' every found theater that is not active goes to Inactive. For example, Active "A|B" with a
    ''' fresh list of A and C gives Active "A" and Inactive "C". A country without locations stops
    ''' the update with False after earlier countries have already been changed.
    ''' </summary>
    Public Function UpdateTheaters(oLogFile As LogFile) As Boolean

        Dim oXmlDataFile As XmlDataFile
        Dim sCountryArray(), sLocationArray(), sTheaterArray(), sTheaterUpdateArray(), sActiveTheatersArray(), sInactiveTheatersArray() As String
        Dim sCountry, sLocationsValue, sLocation, sTheatersActiveValue, sInactiveTheatersValue, sArrayElement As String

        'Create xml data object
        oLogFile.AddEntry("Reading: " & sLocationFile & "...")
        oXmlDataFile = New XmlDataFile(sLocationFile, "")
        oLogFile.AddEntry("Completed.")
        oLogFile.AddEntry("")

        'Get a list of countries in the xml document
        sCountryArray = oXmlDataFile.GetElementValues(XML_LOCATION_ROOT, XML_COUNTRY_NAME)

        For Each sCountry In sCountryArray
            ' Erase clears the merged list so that one country's theaters do not carry into the
            ' next.
            Erase sTheaterUpdateArray

            'Save locations, active theaters, and inactive theaters
            sLocationsValue = oXmlDataFile.GetElementValue(XML_LOCATION_ROOT & "[" & XML_COUNTRY_NAME & "='" & sCountry & "']" & "/" & XML_LOCATIONS_LIST)

            If sLocationsValue <> "" Then
                sLocationArray = Split(sLocationsValue, DB_DELIMITER)
            Else
                oLogFile.AddEntry("Error: Please enter in at least one postal code/city for country " & Chr(39) & sCountry & Chr(39) & ".")
                Return False
            End If

            sTheatersActiveValue = oXmlDataFile.GetElementValue(XML_LOCATION_ROOT & "[" & XML_COUNTRY_NAME & "='" & sCountry & "']" & "/" & XML_THEATERS_ACTIVE)
            sInactiveTheatersValue = ""

            'Get theater names for the given postcode
            For Each sLocation In sLocationArray
                oLogFile.AddEntry("Getting theater names for " & sCountry & " in " & sLocation & "...")

                'Which country did we select from?
                Select Case sCountry
                    Case AUSTRALIA
                        oYahooAustraliaTheaterList = New YahooAustraliaTheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oYahooAustraliaTheaterList.GetTheaterList()
                        oYahooAustraliaTheaterList.Dispose()

                    Case BELGIUM
                        oCinebelBETheaterList = New CinebelBETheaterList(sLocation, sTempFolder)
                        sTheaterArray = oCinebelBETheaterList.GetTheaterList()
                        oCinebelBETheaterList.Dispose()

                    Case FRANCE
                        oAlloCineFRTheaterList = New AlloCineFRTheaterList(sLocation, sTempFolder)
                        sTheaterArray = oAlloCineFRTheaterList.GetTheaterList()
                        oAlloCineFRTheaterList.Dispose()

                    Case ITALY
                        oMyMoviesItalyTheaterList = New MyMoviesItalyTheaterList(sCountry, sLocation, Today, sTempFolder)
                        sTheaterArray = oMyMoviesItalyTheaterList.GetTheaterList()
                        oMyMoviesItalyTheaterList.Dispose()

                    Case GERMANY
                        oKinoGermanyTheaterList = New KinoGermanyTheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oKinoGermanyTheaterList.GetTheaterList()
                        oKinoGermanyTheaterList.Dispose()

                    Case NETHERLANDS
                        oBelbiosNLTheaterList = New BelbiosNLTheaterList(sLocation, sTempFolder)
                        sTheaterArray = oBelbiosNLTheaterList.GetTheaterList()
                        oBelbiosNLTheaterList.Dispose()

                    Case NEW_ZEALAND
                        oFlicksNZTheaterList = New FlicksNZTheaterList(sLocation, sTempFolder)
                        sTheaterArray = oFlicksNZTheaterList.GetTheaterList()
                        oFlicksNZTheaterList.Dispose()

                    Case NORWAY
                        oFilmwebNorwayTheaterList = New FilmwebNorwayTheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oFilmwebNorwayTheaterList.GetTheaterList()
                        oFilmwebNorwayTheaterList.Dispose()

                    Case SINGAPORE
                        oYahooSingaporeTheaterList = New YahooSingaporeTheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oYahooSingaporeTheaterList.GetTheaterList()
                        oYahooSingaporeTheaterList.Dispose()

                    Case SPAIN
                        oYahooSpainTheaterList = New YahooSpainTheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oYahooSpainTheaterList.GetTheaterList()
                        oYahooSpainTheaterList.Dispose()

                    Case SOUTH_AFRICA
                        oC24ZATheaterList = New Channel24ZATheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oC24ZATheaterList.GetTheaterList()
                        oC24ZATheaterList.Dispose()

                    Case SWEDEN
                        oBioGuidenSwedenTheaterList = New BioGuidenSwedenTheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oBioGuidenSwedenTheaterList.GetTheaterList()
                        oBioGuidenSwedenTheaterList.Dispose()

                    Case UNITED_STATES, CANADA, UNITED_KINGDOM
                        oGoogleNorthAmericaUKTheaterList = New GoogleNorthAmericaUKTheaterList(sCountry, sLocation, Today, sTempFolder)
                        sTheaterArray = oGoogleNorthAmericaUKTheaterList.GetTheaterList()
                        oGoogleNorthAmericaUKTheaterList.Dispose()

                    Case CROATIA
                        oKamoHRTheaterList = New KamoCroatiaTheaterList(sLocation, Today, sTempFolder)
                        sTheaterArray = oKamoHRTheaterList.GetTheaterList()
                        oKamoHRTheaterList.Dispose()
                End Select

                ' Theaters found for several locations are added only once, and the list is sorted
                ' after each location so the saved value is alphabetical.
                If UpBound(sTheaterArray, 1) >= 0 Then
                    For Each sArrayElement In sTheaterArray
                        If ArraySearch(sTheaterUpdateArray, sArrayElement) < 0 Then
                            ReDim Preserve sTheaterUpdateArray(UpBound(sTheaterUpdateArray, 1) + 1)
                            sTheaterUpdateArray(UpBound(sTheaterUpdateArray, 1)) = sArrayElement
                        End If
                    Next

                    Array.Sort(sTheaterUpdateArray)
                End If
                oLogFile.AddEntry("Completed.")
                oLogFile.AddEntry("")
            Next

            'Keep the active theaters that are still in the new list
            sActiveTheatersArray = Split(sTheatersActiveValue, DB_DELIMITER)
            sTheatersActiveValue = ""

            If UpBound(sActiveTheatersArray, 1) >= 0 Then
                For Each sArrayElement In sActiveTheatersArray
                    If ArraySearch(sTheaterUpdateArray, sArrayElement) >= 0 Then
                        sTheatersActiveValue = sTheatersActiveValue & sArrayElement & DB_DELIMITER
                    End If
                Next
            End If
            ' The joined text ends with a delimiter and is passed through GetSubStringFirstLast
            ' with the delimiter as end marker. An "N/A" result is stored as an empty string
            ' instead.
            sTheatersActiveValue = GetSubStringFirstLast(sTheatersActiveValue, "", DB_DELIMITER)
            If sTheatersActiveValue = "N/A" Then sTheatersActiveValue = ""

            'Adding any new theaters to the inactive list
            sInactiveTheatersArray = sTheaterUpdateArray
            sActiveTheatersArray = Split(sTheatersActiveValue, DB_DELIMITER)

            If UpBound(sInactiveTheatersArray, 1) >= 0 Then
                For Each sArrayElement In sInactiveTheatersArray
                    If ArraySearch(sActiveTheatersArray, sArrayElement) < 0 Then
                        sInactiveTheatersValue = sInactiveTheatersValue & sArrayElement & DB_DELIMITER
                    End If
                Next
            End If
            sInactiveTheatersValue = GetSubStringFirstLast(sInactiveTheatersValue, "", DB_DELIMITER)
            If sInactiveTheatersValue = "N/A" Then sInactiveTheatersValue = ""

            'Save theater names to xml file
            oLogFile.AddEntry("Saving theater names for " & sCountry & "...")
            ' Both lists are written back through ChangeElementValue, using the same country
            ' predicate that was used to read them.
            oXmlDataFile.ChangeElementValue(XML_LOCATION_ROOT & "[" & XML_COUNTRY_NAME & "='" & sCountry & "']" & "/" & XML_THEATERS_ACTIVE, sTheatersActiveValue)
            oXmlDataFile.ChangeElementValue(XML_LOCATION_ROOT & "[" & XML_COUNTRY_NAME & "='" & sCountry & "']" & "/" & XML_THEATERS_INACTIVE, sInactiveTheatersValue)
            oLogFile.AddEntry("Completed.")
            oLogFile.AddEntry("")
        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects showtimes for one country into the shared library. It splits the pipe-joined
    ''' locations and active theaters, then runs the country's downloader for each location, once
    ''' per day for most countries. Afterwards it adds posters or trailers from extra sources for
    ''' some countries. Returns False only when either list is empty. Some branches change
    ''' module-level flags, which stay changed for later countries and for GetGeneralMovieData.
    ''' </summary>
    Public Function GetCountryMovieData(ByRef oLogFile As LogFile, ByRef oMovieLibrary As MediaLibrary, sCountry As String, sLocations As String, sTheaters As String) As Boolean

        Dim sLocationArray, sTheaterArray As Object
        Dim oLocation As Object
        Dim nDate As Object
        Dim bPosterYes, bTrailerYes As Boolean
        Dim sDays As String = sNumDays    'The days this country fetches; the configured count stays for the next country

        'Ensures that sCountry is formatted consistanly with the data in the databases and the movie data object country field
        sCountry = StrConv(sCountry, VbStrConv.ProperCase, 0)

        If sLocations <> "" Then
            sLocationArray = Split(sLocations, DB_DELIMITER)
        Else
            oLogFile.AddEntry("Error: Please select a country and a postal code/city before attempting to import movie data.")
            Return False
        End If

        If sTheaters <> "" Then
            sTheaterArray = Split(sTheaters, DB_DELIMITER)
        Else
            oLogFile.AddEntry("Error: Please select one or more active theaters before attempting to import movie data.")
            Return False
        End If

        'Check to see what trailer and poster quality we got
        bPosterYes = sPosterQuality <> QUALITY_NONE
        bTrailerYes = sTrailerQuality <> QUALITY_NONE

        Select Case sTrailerQuality
            Case QUALITY_HIGH_STREAM, QUALITY_LOW_STREAM, QUALITY_MEDIUM_STREAM
                'Streaming trailers are not downloaded here
                bTrailerYes = False
        End Select

        'Skip the local trailer and poster downloads when the config prefers English media
        If sConfigPreferEnglishTrailers = "True" Then bTrailerYes = False
        If sConfigPreferEnglishPosters = "True" Then bPosterYes = False

        'Go through each location and theater selected
        For Each oLocation In sLocationArray

            'Search for movie times based on country
            '----------------------------------------------------------------------------
            Select Case sCountry
                Case AUSTRALIA
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        ' For this source, poster downloading depends only on the poster quality
                        ' being other than None.
                        oYahooAustralia = New YahooAustralia(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), POSTER_IMAGE_TAG, sTempFolder, sPosterFolder, If(sPosterQuality = QUALITY_NONE, False, True))
                        oYahooAustralia.GetMovieData()
                        oYahooAustralia.Dispose()
                    Next

                Case BELGIUM
                    ' This downloader receives the day count and handles the dates itself, so
                    ' there is no day loop.
                    oCinebelBE = New CinebelBE(oMovieLibrary, oLogFile, oLocation, sTheaterArray, sTempFolder, sNumDays)
                    oCinebelBE.GetMovieData()
                    oCinebelBE.Dispose()

                Case FRANCE
                    'A full week is limited to 4 days
                    If sNumDays = 7 Then sDays = 4

                    'Loop for number of days requested
                    For nDate = 0 To sDays - 1
                        oAlloCineFR = New AlloCineFR(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), POSTER_IMAGE_TAG, TRAILER_MOVIE_TAG, sTempFolder, sPosterFolder, If(sPosterQuality = QUALITY_NONE, False, True), sTrailerFolder, bTrailerYes)
                        oAlloCineFR.GetMovieData()
                        oAlloCineFR.Dispose()
                    Next

                Case ITALY
                    'HD trailers are not downloaded from this site
                    If sTrailerQuality = QUALITY_HD480 Or sTrailerQuality = QUALITY_HD720 Or sTrailerQuality = QUALITY_HD1080 Then bTrailerYes = False
                    ' Italy runs once per location, without a day loop.
                    oMyMoviesItaly = New MyMoviesItaly(oMovieLibrary, oLogFile, sCountry, oLocation, sTheaterArray, Today.AddDays(nDate), POSTER_IMAGE_TAG, sTempFolder, sPosterFolder, sPosterQuality, If(sTrailerQuality = QUALITY_NONE, "", sTrailerFolder), bTrailerYes)
                    oMyMoviesItaly.GetMovieData()
                    oMyMoviesItaly.Dispose()

                Case GERMANY
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        oKinoGermany = New KinoGermany(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), POSTER_IMAGE_TAG, TRAILER_MOVIE_TAG, sTempFolder, sPosterFolder, If(sPosterQuality = QUALITY_NONE, False, True), sTrailerFolder, bTrailerYes)
                        oKinoGermany.GetMovieData()
                        oKinoGermany.Dispose()
                    Next

                Case NETHERLANDS
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        oBelbiosNL = New BelbiosNL(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), sTempFolder, POSTER_IMAGE_TAG, sPosterFolder, If(sPosterQuality = QUALITY_NONE, False, True))
                        oBelbiosNL.GetMovieData()
                        oBelbiosNL.Dispose()
                    Next

                Case NEW_ZEALAND
                    'Does not support getting English trailers nor English posters though
                    sPreferEnglishTrailers = "True"
                    sPreferEnglishPosters = "True"

                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        oFlicksNZ = New FlicksNZ(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), TRAILER_MOVIE_TAG, sTempFolder)
                        oFlicksNZ.GetMovieData()
                        oFlicksNZ.Dispose()
                    Next

                Case NORWAY
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        oFilmwebNorway = New FilmwebNorway(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), POSTER_IMAGE_TAG, sTempFolder, sPosterFolder, If(sPosterQuality = QUALITY_NONE, False, True))
                        oFilmwebNorway.GetMovieData()
                        oFilmwebNorway.Dispose()
                    Next

                Case SINGAPORE
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        oYahooSingapore = New YahooSingapore(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), POSTER_IMAGE_TAG, sTempFolder, sPosterFolder, If(sPosterQuality = QUALITY_NONE, False, True))
                        oYahooSingapore.GetMovieData()
                        oYahooSingapore.Dispose()
                    Next

                Case SPAIN
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        oYahooSpain = New YahooSpain(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), POSTER_IMAGE_TAG, sTempFolder, sPosterFolder, If(sPosterQuality <> QUALITY_NONE, True, False))
                        oYahooSpain.GetMovieData()
                        oYahooSpain.Dispose()
                    Next

                Case SOUTH_AFRICA
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        ' The South Africa and Sweden downloaders take no poster or trailer
                        ' arguments; Sweden gets its media from the extra source after the loop.
                        oC24ZA = New Channel24ZA(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), sTempFolder)
                        oC24ZA.GetMovieData()
                        oC24ZA.Dispose()
                    Next

                Case SWEDEN
                    'Loop for number of days requested
                    For nDate = 0 To sNumDays - 1
                        oBioGuidenSweden = New BioGuidenSweden(oMovieLibrary, oLogFile, oLocation, sTheaterArray, Today.AddDays(nDate), sTempFolder)
                        oBioGuidenSweden.GetMovieData()
                        oBioGuidenSweden.Dispose()
                    Next

                Case CROATIA
                    'Loop for number of days requested
                    For nDate = 1 To CInt(sNumDays)
                        oKamoHR = New KamoCroatia(oMovieLibrary, oLogFile, oLocation, sTheaterArray, nDate, IMDB_TAG, sTempFolder)
                        oKamoHR.GetMovieData()
                        oKamoHR.Dispose()
                    Next

                    'Does not support getting English trailers nor English posters though
                    sPreferEnglishPosters = "True"
                    sPreferEnglishTrailers = "True"

                Case UNITED_STATES, CANADA, UNITED_KINGDOM
                    'Limit to 4 days
                    If sNumDays > 4 Then sDays = 4
                    'Loop for number of days requested
                    For nDate = 0 To sDays - 1
                        oGoogleNorthAmericaUK = New GoogleNorthAmericaUK(oMovieLibrary, oLogFile, sCountry, oLocation, sTheaterArray, Today.AddDays(nDate), IMDB_TAG, sTempFolder)
                        oGoogleNorthAmericaUK.GetMovieData()
                        oGoogleNorthAmericaUK.Dispose()
                    Next

                    'The listings only show the runtime and the rating, so we
                    'force the IMDB download to gather information such as the year, genres, synopsis, and more...
                    sDownloadExtraDetails = True

                    'Does not support getting English posters though
                    sPreferEnglishPosters = "True"
            End Select
        Next

        'Get posters for Belgium and the Netherlands
        '----------------------------------------------------------------------------
        If sPosterQuality <> QUALITY_NONE Then
            ' Runs once per country after all locations, adding posters for the movies already
            ' collected. The inner If always gives True because of the enclosing check.
            Select Case sCountry
                Case BELGIUM, NETHERLANDS
                    oBiosAgendaPosters = New BiosAgendaPosters(oMovieLibrary, oLogFile, sTempFolder, If(sPosterQuality = QUALITY_NONE, False, True), POSTER_IMAGE_TAG, sPosterFolder, bPosterYes)
                    oBiosAgendaPosters.Dispose()
            End Select
        End If

        'Check for Poster, or Trailer if option is not set to nothing
        '----------------------------------------------------------------------------
        If sPosterQuality <> QUALITY_NONE Or sTrailerQuality <> QUALITY_NONE Then
            Select Case sCountry
                Case SWEDEN
                    ' CheckExistingMediaFiles is called before the extra source is constructed,
                    ' matching the order used in GetGeneralMovieData.
                    oMovieLibrary.CheckExistingMediaFiles(oLogFile, sTrailerFolder, TRAILER_MOVIE_TAG, "Trailer", "Yes")
                    oSFPostersTrailers = New SFPostersTrailers(oMovieLibrary, oLogFile, sTempFolder, If(sTrailerQuality <> QUALITY_NONE, TRAILER_MOVIE_TAG, ""), sTrailerFolder, If(sPosterQuality <> QUALITY_NONE, POSTER_IMAGE_TAG, ""), sPosterFolder, bTrailerYes)
                    oSFPostersTrailers.Dispose()

                Case SPAIN
                    oMovieLibrary.CheckExistingMediaFiles(oLogFile, sTrailerFolder, TRAILER_MOVIE_TAG, "Trailer", "Yes")
                    oFilmAffinityTrailers = New FilmAffinityTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, bTrailerYes)
                    oFilmAffinityTrailers.Dispose()

                Case ITALY
                    'HD trailers come from a separate trailer site
                    If sTrailerQuality = QUALITY_HD480 Or sTrailerQuality = QUALITY_HD720 Or sTrailerQuality = QUALITY_HD1080 Then
                        oComingSoonTrailers = New CSTrailers(oMovieLibrary, oLogFile, sTempFolder, sTrailerQuality, TRAILER_MOVIE_TAG, sTrailerFolder, bTrailerYes)
                        oComingSoonTrailers.Dispose()
                    End If
            End Select
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs once after all countries and enriches the shared library in this order: extra details,
    ''' backdrops, English or high-quality posters, poster downloads, two trailer sources, then
    ''' trailer downloads. It reads the working English and extra-details flags, which earlier
    ''' countries may have switched on. Each source is constructed and disposed at once, with no
    ''' other member called on it here.
    ''' </summary>
    Public Sub GetGeneralMovieData(ByRef oLogFile As LogFile, ByRef oMovieLibrary As MediaLibrary)

        Dim bDownloadTrailers As Boolean

        'Get synopsis from IMDB
        '----------------------------------------------------------------------------
        If sDownloadExtraDetails Then
            oIMDB = New IMDB(oMovieLibrary, IMDB_TAG, oLogFile, POSTER_IMAGE_TAG, sPosterFolder, sTempFolder)
            oIMDB.Dispose()
        End If

        'Get photo and backdrop from TMDB
        '----------------------------------------------------------------------------
        If CBool(sDownloadFanart) Or CBool(sDownloadExtraDetailsTMDB) Then
            oTMDB = New TMDB(oMovieLibrary, oLogFile, POSTER_IMAGE_TAG, sPosterFolder, BACKDROP_TAG, sBackdropFolder, sDownloadExtraDetailsTMDB, sDownloadFanart)
            oTMDB.Dispose()
        End If

        'Get English poster from Impawards.com
        '----------------------------------------------------------------------------
        If sPosterQuality = QUALITY_HIGH OrElse sPreferEnglishPosters = "True" Then
            oImpaPosters = New ImpaPosters(oMovieLibrary, oLogFile, POSTER_IMAGE_TAG, sTempFolder, sPosterFolder, sPreferEnglishPosters)
            oImpaPosters.Dispose()
        End If

        'Download posters
        '----------------------------------------------------------------------------
        If sPosterQuality <> QUALITY_NONE Then
            ' Posters are downloaded only after every source above has had its chance to add
            ' links.
            oMovieLibrary.DownloadLinks(POSTER_IMAGE_TAG, sPosterFolder)
        End If

        'Get trailers from Apple Trailers if the trailer is not marked appropriately
        '----------------------------------------------------------------------------

        'Check for existing trailers and and reference movie table for trailer information
        Select Case sTrailerQuality
            Case QUALITY_LOW, QUALITY_MEDIUM, QUALITY_HIGH, QUALITY_HD480, QUALITY_HD720, QUALITY_HD1080
                oMovieLibrary.CheckExistingMediaFiles(oLogFile, sTrailerFolder, TRAILER_MOVIE_TAG, "Trailer", "Yes")
        End Select

        'Configure Apple Trailers downloader class
        Select Case sTrailerQuality
            Case QUALITY_LOW
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 0, sPreferEnglishTrailers, False)
            Case QUALITY_LOW_STREAM
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, False, 0, sPreferEnglishTrailers, False)
            Case QUALITY_MEDIUM
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 1, sPreferEnglishTrailers, False)
            Case QUALITY_MEDIUM_STREAM
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, False, 1, sPreferEnglishTrailers, False)
            Case QUALITY_HIGH
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 2, sPreferEnglishTrailers, False)
            Case QUALITY_HIGH_STREAM
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, False, 2, sPreferEnglishTrailers, False)
            Case QUALITY_HD480
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 3, sPreferEnglishTrailers, False)
            Case QUALITY_HD720
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 4, sPreferEnglishTrailers, False)
            Case QUALITY_HD1080
                oAppleTrailers = New AppleTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 5, sPreferEnglishTrailers, False)
        End Select

        'Do the search if trailer is set to download
        If sTrailerQuality <> QUALITY_NONE Then oAppleTrailers.Dispose()

        'Configure Movie List Trailers downloader class
        Select Case sTrailerQuality
            Case QUALITY_LOW
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 0, sPreferEnglishTrailers)
            Case QUALITY_LOW_STREAM
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, False, 0, sPreferEnglishTrailers)
            Case QUALITY_MEDIUM
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 1, sPreferEnglishTrailers)
            Case QUALITY_MEDIUM_STREAM
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, False, 1, sPreferEnglishTrailers)
            Case QUALITY_HIGH
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 2, sPreferEnglishTrailers)
            Case QUALITY_HIGH_STREAM
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, False, 2, sPreferEnglishTrailers)
            Case QUALITY_HD480
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 3, sPreferEnglishTrailers)
            Case QUALITY_HD720
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 4, sPreferEnglishTrailers)
            Case QUALITY_HD1080
                oMovieListTrailers = New MovieListTrailers(oMovieLibrary, oLogFile, TRAILER_MOVIE_TAG, sTempFolder, sTrailerFolder, True, 5, sPreferEnglishTrailers)
        End Select

        'Do the search if trailer is set to download
        If sTrailerQuality <> QUALITY_NONE Then oMovieListTrailers.Dispose()

        'Download trailers
        '----------------------------------------------------------------------------
        If sTrailerQuality <> QUALITY_NONE Then
            oLogFile.AddEntry("Check and download (if needed) trailers...")
            bDownloadTrailers = True

            ' Streaming qualities still run the check, but with downloading turned off.
            Select Case sTrailerQuality
                Case QUALITY_HIGH_STREAM, QUALITY_LOW_STREAM, QUALITY_MEDIUM_STREAM
                    bDownloadTrailers = False    'This is for Streaming
            End Select

            oMovieLibrary.CheckAndDownloadTrailers(TRAILER_MOVIE_TAG, sTrailerFolder, bDownloadTrailers)

            oLogFile.AddEntry("Completed")
            oLogFile.AddEntry("")
        End If
    End Sub

End Module

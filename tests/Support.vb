Imports System.Net
Imports ixnerel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in web once, in-process on a free port, points the default proxy at it, and
''' gives each test a fresh folder with a config that ixnerel.ReadConfigFile has read.
''' </summary>
Public Module Support
    Private ReadOnly oServer As StandInWeb.StandInServer = StartServer()

    ''' <summary>The stand-in's proxy address, for programs that the tests start.</summary>
    Public ReadOnly Property ProxyUrl As String
        Get
            Return "http://127.0.0.1:" & oServer.Port
        End Get
    End Property

    Private Function StartServer() As StandInWeb.StandInServer
        Dim server As New StandInWeb.StandInServer(0, Path.Combine(AppContext.BaseDirectory, "listings.xml"))
        server.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & server.Port)
        Return server
    End Function

    ''' <summary>
    ''' Writes the locations file and the sample config (with absolute folders and the given
    ''' "Name=Value" settings) into a new folder, and returns the config's path.
    ''' </summary>
    Public Function NewConfig(locations As XElement, ParamArray settings As String()) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ixnerel-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim config As XElement = XElement.Load(Path.Combine(AppContext.BaseDirectory, "config.xml"))
        For Each e In config.Elements()
            If e.Value.StartsWith("./") Then e.Value = folder & "/" & e.Value.Substring(2)
        Next
        config.<LocationFile>.Value = folder & "/locations.xml"
        For Each s In settings
            Dim name As String = s.Split("="c)(0)
            If s.Contains("=") Then config.Element(name).Value = s.Substring(name.Length + 1) Else config.Element(name).Remove()
        Next
        config.Save(Path.Combine(folder, "config.xml"))
        locations.Save(Path.Combine(folder, "locations.xml"))
        Return Path.Combine(folder, "config.xml")
    End Function

    ''' <summary>A locations file with one country.</summary>
    Public Function Locations(country As String, cities As String, active As String) As XElement
        Return <LocationList><LocationDetails><Country><%= country %></Country><Locations><%= cities %></Locations><Active><%= active %></Active><Inactive/></LocationDetails></LocationList>
    End Function

    ''' <summary>Reads the config as the program does and opens its log.</summary>
    Public Function Start(configFile As String) As LogFile
        Assert.True(ReadConfigFile(configFile))
        Return New LogFile(Path.Combine(Path.GetDirectoryName(configFile), "ixnerel.log"))
    End Function

    ''' <summary>Runs /UpdateTheatersOnly and returns the country's Active and Inactive lists.</summary>
    Public Function UpdateCountry(country As String, cities As String, active As String) As String()
        Dim config As String = NewConfig(Locations(country, cities, active))
        Assert.True(UpdateTheaters(Start(config)))
        Dim result As XElement = XElement.Load(Path.Combine(Path.GetDirectoryName(config), "locations.xml"))
        Return {result...<Active>.Value, result...<Inactive>.Value}
    End Function

    ''' <summary>The media steps that the sample config turns on, turned off: a test turns on what it checks.</summary>
    Public ReadOnly MediaOff As String() = {"DownloadExtraDetails=False", "DownloadExtraDetailsTMDB=False", "DownloadFanArt=False", "PosterQuality=None", "TrailerQuality=None", "RemoveOldMedia=False"}

    ''' <summary>Gathers one country's showtimes as the program does, with the media off and the given settings.</summary>
    Public Function Showtimes(country As String, cities As String, active As String, ParamArray settings As String()) As MediaLibrary
        Dim library As New MediaLibrary()
        GetCountryMovieData(Start(NewConfig(Locations(country, cities, active), MediaOff.Concat(settings).ToArray())), library, country, cities, active)
        Return library
    End Function

    ''' <summary>The library's showings as "Theater|Date|Film|Times" lines.</summary>
    Public Function Rows(library As MediaLibrary) As String()
        Return (From r As DataRow In library.GetLocationTableRows() Select String.Join("|", r("Name"), r("Date"), r("MediaName"), r("Times"))).ToArray()
    End Function

    ''' <summary>A date offset from today in a site's format.</summary>
    Public Function Day(offset As Integer, format As String) As String
        Return Date.Today.AddDays(offset).ToString(format)
    End Function
End Module

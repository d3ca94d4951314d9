Imports ixnerel

''' <summary>
''' Checks which config files ReadConfigFile accepts and which it rejects, and how two countries in
''' one run share a library.
''' </summary>
Public Class ConfigTests
    <Fact>
    Public Sub SampleConfigIsAccepted()
        Assert.True(ReadConfigFile(NewConfig(Locations("Belgium", "Gent", "Sphinx"))))
    End Sub

    <Theory>
    <InlineData("NumberOfDays=0")>
    <InlineData("NumberOfDays=300")>
    <InlineData("PosterQuality=Best")>
    <InlineData("TrailerQuality=HD2160")>
    <InlineData("RemoveOldMedia")>
    Public Sub BadSettingIsRejected(setting As String)
        ' Each bad setting goes next to a valid location list, so the refusal comes from that one
        ' setting; 0 and 300 days, the quality names Best and HD2160, and a bare RemoveOldMedia
        ' with no value are all refused.
        Assert.False(ReadConfigFile(NewConfig(Locations("Belgium", "Gent", "Sphinx"), setting)))
    End Sub

    ''' <summary>RemoveOldMedia cleans these folders, so none of them may be the working directory.</summary>
    <Theory>
    <InlineData("PosterFolder")>
    <InlineData("TrailerFolder")>
    <InlineData("BackDropFolder")>
    Public Sub CleanedFolderInTheWorkingDirectoryIsRejected(folder As String)
        ' Environment.CurrentDirectory is where the test process runs, so this points the cleaned
        ' folder at the working directory itself.
        Assert.False(ReadConfigFile(NewConfig(Locations("Belgium", "Gent", "Sphinx"), folder & "=" & Environment.CurrentDirectory)))
    End Sub

    ''' <summary>The United States listed first: the Netherlands after it still gets its five days and its local posters.</summary>
    <Fact>
    Public Sub EnglishCountryFirstLeavesTheNextCountrysDaysAndPosters()
        ' MediaOff is extended with five days and low-quality posters, and the English-language
        ' country comes first in the list.
        Dim config As String = NewConfig(<LocationList>
                                             <LocationDetails><Country>United States</Country><Locations>10001</Locations><Active>Regal Union Square</Active></LocationDetails>
                                             <LocationDetails><Country>Netherlands</Country><Locations>Amsterdam</Locations><Active>Pathe Tuschinski</Active></LocationDetails>
                                         </LocationList>, MediaOff.Concat({"NumberOfDays=5", "PosterQuality=Low"}).ToArray())
        ' Both countries write into one log and one library, so anything the first call changes
        ' carries over into the second.
        Dim log As LogFile = Start(config), library As New MediaLibrary()
        Assert.True(GetCountryMovieData(log, library, "United States", "10001", "Regal Union Square"))
        Assert.True(GetCountryMovieData(log, library, "Netherlands", "Amsterdam", "Pathe Tuschinski"))
        ' Day 4 is the fifth day counted from today, so this row proves the Netherlands still got
        ' all five days after the United States.
        Assert.Contains("Pathe Tuschinski|" & Day(4, "MM/dd/yyyy") & "|Film Gamma|18:30", Rows(library))
        ' Backslashes become forward slashes before the existence check, so a Windows-style stored
        ' path still resolves; the message shows the stored value if it fails.
        Assert.True(File.Exists(library.GetMediaValue("Film Gamma", "image").Replace("\", "/")), "image: " & library.GetMediaValue("Film Gamma", "image"))
    End Sub

    <Fact>
    Public Sub MalformedLocationFileIsRejected()
        Dim config As String = NewConfig(Locations("Belgium", "Gent", "Sphinx"))
        ' Overwrites the locations.xml written beside the config with an unclosed document,
        ' leaving the config itself valid.
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(config), "locations.xml"), "<LocationList><LocationDetails>")
        Assert.False(ReadConfigFile(config))
    End Sub
End Class

''' <summary>
''' Tests XmlDataFile directly on the locations.xml that NewConfig writes in the same folder as the
''' config.
''' </summary>
Public Class XmlDataFileTests
    <Fact>
    Public Sub ReadsValuesByXPath()
        Dim config As String = NewConfig(<LocationList>
                                             <LocationDetails><Country>Belgium</Country><Active>Sphinx</Active></LocationDetails>
                                             <LocationDetails><Country>Norway</Country><Active>Colosseum</Active></LocationDetails>
                                         </LocationList>)
        Dim data As New XmlDataFile(Path.Combine(Path.GetDirectoryName(config), "locations.xml"), "")
        Assert.True(data.IsWellFormedXml())
        ' GetElementValues gives the named child of every matched node, in document order.
        Assert.Equal({"Belgium", "Norway"}, data.GetElementValues("/LocationList/LocationDetails", "Country"))
        Assert.Equal("Colosseum", data.GetElementValue("/LocationList/LocationDetails[Country='Norway']/Active"))
        ' A path that matches nothing gives an empty string rather than an error.
        Assert.Equal("", data.GetElementValue("/LocationList/LocationDetails[Country='Spain']/Active"))
        ' The plural form gives an empty collection in that case.
        Assert.Empty(data.GetElementValues("/LocationList/Nothing", "Country"))
    End Sub

    <Fact>
    Public Sub MissingFileIsNotWellFormed()
        ' A random GUID name in the temp folder is a file that does not exist, and that counts as
        ' not well formed.
        Assert.False(New XmlDataFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()), "").IsWellFormedXml())
    End Sub

    <Fact>
    Public Sub ChangeElementValueWritesTheFileAtOnce()
        Dim file As String = Path.Combine(Path.GetDirectoryName(NewConfig(<LocationList><LocationDetails><Country>Belgium</Country><Active>Sphinx</Active></LocationDetails></LocationList>)), "locations.xml")
        Dim data As New XmlDataFile(file, "")
        data.ChangeElementValue("/LocationList/LocationDetails[Country='Belgium']/Active", "")
        ' The written XML has no Inactive element, so this call must create it for the reread to
        ' find Sphinx.
        data.ChangeElementValue("/LocationList/LocationDetails[Country='Belgium']/Inactive", "Sphinx")
        ' A second XmlDataFile reads the file from disk, and no save method was called, so both
        ' values prove each change was written at once.
        Dim reread As New XmlDataFile(file, "")
        Assert.Equal("", reread.GetElementValue("/LocationList/LocationDetails[Country='Belgium']/Active"))
        Assert.Equal("Sphinx", reread.GetElementValue("/LocationList/LocationDetails[Country='Belgium']/Inactive"))
    End Sub
End Class

Imports ixnerel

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
        Assert.False(ReadConfigFile(NewConfig(Locations("Belgium", "Gent", "Sphinx"), setting)))
    End Sub

    <Fact>
    Public Sub MalformedLocationFileIsRejected()
        Dim config As String = NewConfig(Locations("Belgium", "Gent", "Sphinx"))
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(config), "locations.xml"), "<LocationList><LocationDetails>")
        Assert.False(ReadConfigFile(config))
    End Sub
End Class

Public Class XmlDataFileTests
    <Fact>
    Public Sub ReadsValuesByXPath()
        Dim config As String = NewConfig(<LocationList>
                                             <LocationDetails><Country>Belgium</Country><Active>Sphinx</Active></LocationDetails>
                                             <LocationDetails><Country>Norway</Country><Active>Colosseum</Active></LocationDetails>
                                         </LocationList>)
        Dim data As New XmlDataFile(Path.Combine(Path.GetDirectoryName(config), "locations.xml"), "")
        Assert.True(data.IsWellFormedXml())
        Assert.Equal({"Belgium", "Norway"}, data.GetElementValues("/LocationList/LocationDetails", "Country"))
        Assert.Equal("Colosseum", data.GetElementValue("/LocationList/LocationDetails[Country='Norway']/Active"))
        Assert.Equal("", data.GetElementValue("/LocationList/LocationDetails[Country='Spain']/Active"))
        Assert.Empty(data.GetElementValues("/LocationList/Nothing", "Country"))
    End Sub

    <Fact>
    Public Sub MissingFileIsNotWellFormed()
        Assert.False(New XmlDataFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()), "").IsWellFormedXml())
    End Sub

    <Fact>
    Public Sub ChangeElementValueWritesTheFileAtOnce()
        Dim file As String = Path.Combine(Path.GetDirectoryName(NewConfig(<LocationList><LocationDetails><Country>Belgium</Country><Active>Sphinx</Active></LocationDetails></LocationList>)), "locations.xml")
        Dim data As New XmlDataFile(file, "")
        data.ChangeElementValue("/LocationList/LocationDetails[Country='Belgium']/Active", "")
        data.ChangeElementValue("/LocationList/LocationDetails[Country='Belgium']/Inactive", "Sphinx")
        Dim reread As New XmlDataFile(file, "")
        Assert.Equal("", reread.GetElementValue("/LocationList/LocationDetails[Country='Belgium']/Active"))
        Assert.Equal("Sphinx", reread.GetElementValue("/LocationList/LocationDetails[Country='Belgium']/Inactive"))
    End Sub
End Class

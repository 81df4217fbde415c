''' <summary>
''' These tests check Run end to end with the default WPL format, the default output folder, and how
''' argument errors are reported together.
''' </summary>
Public Class MainRunTests

    <Fact>
    Public Sub Run_WritesOneWplPerPlaylistInPlaylistOrder()
        Prepare()

        ' With no format switch, one .wpl file is written per playlist.
        Assert.Equal(0, Run())

        Dim wpl As New Xml.XmlDocument
        wpl.Load(IO.Path.Combine(strOutFolder, "Road Trip.wpl"))
        Dim srcs As New List(Of String)
        For Each media As Xml.XmlNode In wpl.SelectNodes("/smil/body/seq/media")
            srcs.Add(media.Attributes("src").Value)
        Next
        'track 104 has no Location, so it is left out
        Assert.Equal({SongPath("three.mp3"), SongPath("one song.mp3"), SongPath("two.m4a")}, srcs.ToArray())
        Assert.Equal("Road Trip", wpl.SelectSingleNode("/smil/head/title").InnerText)
        Assert.True(IO.File.Exists(IO.Path.Combine(strOutFolder, "Chill.wpl")))
    End Sub

    <Fact>
    Public Sub DefaultOutputFolder_IsPlaylistsExportedBesideTheLibrary()
        Prepare()
        ' Without "out", getOptionString falls back to a PlaylistsExported folder beside the
        ' library.
        dOptions.Remove("out")

        Assert.Equal(IO.Path.GetDirectoryName(IO.Path.GetFullPath(getOptionString("in"))) & "\PlaylistsExported\", getOptionString("out"))
    End Sub

    <Fact>
    Public Sub ValidateArguments_ReportsEveryErrorTogether()
        Prepare("in:nothere.xml", "replace:abc", "stars:2;9", "format:xyz", "playlists")

        Assert.Equal(1, Run())

        ' validateArguments collects all five errors, with the missing library reported first,
        ' instead of stopping at the first one.
        Assert.Equal(5, ErrorMessages.Count)
        Assert.Contains("Cannot find the iTunes Library", ErrorMessages(0))
        Assert.Contains("/playlist option passed with no values", ErrorMessages)
        Assert.Contains("You must use * between the old text and new text", ErrorMessages)
        Assert.Contains("Invalid format specified: xyz", ErrorMessages)
        Assert.Contains("/STARS values must be 0-5", ErrorMessages)
        ' Run returns before LibraryImport when validation fails, so the output folder stays
        ' empty.
        Assert.Empty(IO.Directory.GetFiles(strOutFolder))
    End Sub

End Class

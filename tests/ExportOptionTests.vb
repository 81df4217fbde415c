''' <summary>
''' These tests run full exports on the prepared library to check the options: format and file
''' naming, choosing playlists, path replacement, shuffle, filters, the transformed library XML, and
''' the path rules. A test that calls Prepare again gets a new temporary folder and cleared options,
''' so one run's output never counts in the next run's checks.
''' </summary>
Public Class ExportOptionTests

    <Fact>
    Public Sub Format_IsReadInAnyCase_AndSameNamesGetANumber()
        Prepare("format:M3U8E")

        Assert.Equal(0, Run())

        Dim bytes As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(strOutFolder, "Road Trip.m3u8"))
        ' An M3U8E file starts with the UTF-8 byte order mark.
        Assert.Equal({&HEF, &HBB, &HBF}, bytes.Take(3).ToArray())
        ' The EXTINF length is in seconds; Two's Total_Time of 180000 ms becomes 180.
        Assert.Equal({"#EXTM3U",
                      "#EXTINF:200, Gamma - Three", SongPath("three.mp3"),
                      "#EXTINF:215, Alpha - One", SongPath("one song.mp3"),
                      "#EXTINF:180, Beta - Two", SongPath("two.m4a")}, ReadOut("Road Trip.m3u8"))
        ' The second playlist named chill gets " (2)", so it does not overwrite Chill.m3u8.
        Assert.Equal({"#EXTM3U", "#EXTINF:215, Alpha - One", SongPath("one song.mp3")}, ReadOut("chill (2).m3u8"))
    End Sub

    <Fact>
    Public Sub Playlists_AreChosenByNameOrFromATextFile()
        ' Names are matched ignoring case, and "nothing" matches no playlist without causing an
        ' error; the two files are Chill.m3u and chill (2).m3u.
        Prepare("format:m3u", "playlists:CHILL;nothing")
        Assert.Equal(0, Run())
        Assert.Equal(2, IO.Directory.GetFiles(strOutFolder).Length)
        Assert.Equal({SongPath("one song.mp3")}, ReadOut("chill (2).m3u"))

        Prepare("format:m3u")
        Dim strList As String = IO.Path.Combine(strFolder, "list.txt")
        IO.File.WriteAllLines(strList, {"road trip"})
        ' A value ending in ".txt" is read as a file of playlist names, one per line.
        SetSwitches("playlists:" & strList)
        Assert.Equal(0, Run())
        Assert.Equal(1, IO.Directory.GetFiles(strOutFolder).Length)
        Assert.Equal(3, ReadOut("Road Trip.m3u").Length)
    End Sub

    <Fact>
    Public Sub Replace_SwapsTheLeadingTextOfEachPath()
        Prepare("format:m3u", "playlists:chill")
        ' The value is old text, "*", then new text; SongPath("") is the songs folder with its
        ' trailing "\", which is swapped for D:\Music\.
        SetSwitches("replace:" & SongPath("") & "*D:\Music\")

        Assert.Equal(0, Run())

        Assert.Equal({"D:\Music\two.m4a", "D:\Music\three.mp3"}, ReadOut("Chill.m3u"))
    End Sub

    <Fact>
    Public Sub Shuffle_WritesTheSameSongsInAnotherOrder()
        Prepare("format:m3u", "playlists:Road Trip", "shuffle:1")
        Assert.Equal(0, Run())

        Dim orders As New HashSet(Of String)
        ' Each export shuffles again from the already imported songs, so 30 exports make a
        ' repeated single order very unlikely.
        For i As Integer = 1 To 30
            PlaylistExport()
            Dim lines As String() = ReadOut("Road Trip.m3u")
            Assert.Equal({SongPath("one song.mp3"), SongPath("three.mp3"), SongPath("two.m4a")}, lines.OrderBy(Function(l) l).ToArray())
            orders.Add(String.Join("|", lines))
        Next
        Assert.True(orders.Count > 1)
    End Sub

    <Fact>
    Public Sub Filters_LeaveOutTypesRatingsAndUncheckedSongs()
        Prepare("format:m3u", "playlists:Road Trip", "excludetype:mp3;wav")
        Assert.Equal(0, Run())
        ' Excluding mp3 and wav leaves only the m4a song.
        Assert.Equal({SongPath("two.m4a")}, ReadOut("Road Trip.m3u"))

        'a rating of 0 stands for unrated songs
        Prepare("format:m3u", "playlists:Road Trip", "stars:3;0")
        Assert.Equal(0, Run())
        Assert.Equal({SongPath("three.mp3"), SongPath("two.m4a")}, ReadOut("Road Trip.m3u"))

        Prepare("format:m3u", "playlists:Road Trip", "checked")
        Assert.Equal(0, Run())
        ' With "checked", two.m4a is left out as unchecked.
        Assert.Equal({SongPath("three.mp3"), SongPath("one song.mp3")}, ReadOut("Road Trip.m3u"))
    End Sub

    <Fact>
    Public Sub KeepTransform_WritesOneTrackElementPerTrack()
        Prepare("kt")

        Assert.Equal(0, Run())

        Dim doc As New Xml.XmlDocument
        doc.Load(IO.Path.Combine(strOutFolder, "LibraryTransformed.xml"))
        ' All four tracks are written, including 104, which has no Location and is left out of the
        ' playlists.
        Assert.Equal(4, doc.SelectNodes("//track").Count)
        Dim two As Xml.XmlNode = doc.SelectSingleNode("//track[@Track_ID='102']")
        Assert.Equal("Two", two.Attributes("Name").Value)
        Assert.Equal("180000", two.Attributes("Total_Time").Value)
        Assert.Equal("", two.Attributes("Disabled").Value)
    End Sub

    <Fact>
    Public Sub PathRules_OnWindowsPaths()
        Prepare()

        ' Roots are compared ignoring case, and the playlist folder may end with or without "\".
        Assert.Equal("..\Albums\song.mp3", getRelativePath("C:\Music\Albums\song.mp3", "c:\music\Playlists"))
        Assert.Equal("..\a\x.mp3", getRelativePath("\\server\music\a\x.mp3", "\\SERVER\music\playlists\"))
        ' A path on another drive or share cannot be made relative, so it stays whole.
        Assert.Equal("D:\x.mp3", getRelativePath("D:\x.mp3", "C:\out\"))
        Assert.Equal("\\other\music\x.mp3", getRelativePath("\\other\music\x.mp3", "\\server\music\pl\"))

        ' Copies go under Music\; a share path becomes "_" plus the server name, and a drive
        ' letter becomes "_D-drive".
        Assert.Equal("Music\Albums\song.mp3", getCopytoPath("..\Albums\song.mp3", "C:\Music\Albums\song.mp3"))
        Assert.Equal("Music\_other\music\x.mp3", getCopytoPath("\\other\music\x.mp3", "\\other\music\x.mp3"))
        Assert.Equal("Music\_D-drive\x.mp3", getCopytoPath("D:\x.mp3", "D:\x.mp3"))
    End Sub

End Class

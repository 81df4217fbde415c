''' <summary>
''' Each test runs the whole program with /COPY on a fresh library from Prepare. It checks that the
''' queued songs are copied under the output folder's Music subfolder and that the playlist lines
''' point at those copies. It also checks that a second run with /SYNC deletes and logs a stray
''' file, and that a missing source only adds a warning.
''' </summary>
Public Class CopyTests

    <Fact>
    Public Sub Copy_CopiesTheSongsAndThePlaylistNamesTheCopies()
        Prepare("format:m3u", "playlists:Road Trip", "copy")

        Assert.Equal(0, Run())

        Dim lines As String() = ReadOut("Road Trip.m3u")
        Assert.Equal(3, lines.Length)
        For Each strLine As String In lines
            Assert.StartsWith("Music\", strLine)
            Dim strCopy As String = strOutFolder & "\" & strLine
            ' Prepare writes each song file with its own name as its text, so the copy's content
            ' matching the line's file name shows the line points at the right copy.
            Assert.Equal(IO.Path.GetFileName(Replace(strLine, "\", "/")), IO.File.ReadAllText(strCopy))
        Next
    End Sub

    <Fact>
    Public Sub Sync_DeletesAndLogsFilesThatNoSongUses()
        Prepare("format:copyonly", "copy")
        Assert.Equal(0, Run())
        Dim strStray As String = IO.Path.Combine(strOutFolder, "Music", "stray.mp3")
        IO.File.WriteAllText(strStray, "stray")

        Dim strLog As String = IO.Path.Combine(strFolder, "sync.log")
        ' Only the run state is cleared, not dOptions, so the second run keeps format:copyonly and
        ' copy and adds sync.
        ResetRunState()
        SetSwitches("sync:" & strLog)
        Assert.Equal(0, Run())

        Assert.False(IO.File.Exists(strStray))
        Dim log As String() = IO.File.ReadAllLines(strLog)
        ' The log must hold two lines, a header and the full path of the stray file; the three
        ' copies survive because their paths are this run's destinations.
        Assert.Equal(2, log.Length)
        Assert.Contains("Deleted Files:", log(0))
        Assert.Equal(IO.Path.GetFullPath(strStray), log(1))
        Assert.Equal(3, IO.Directory.GetFiles(IO.Path.Combine(strOutFolder, "Music"), "*", IO.SearchOption.AllDirectories).Length)
        'copyonly writes no playlist
        Assert.Empty(IO.Directory.GetFiles(strOutFolder))
    End Sub

    <Fact>
    Public Sub Copy_WarnsOfAMissingSongAndCopiesTheOthers()
        Prepare("format:m3u", "copy")
        ' Removing two.m4a makes File.Copy throw inside CopyMusic, whose Catch only adds a
        ' warning, so Run still returns 0 with two copies made.
        IO.File.Delete(IO.Path.Combine(strSongsFolder, "two.m4a"))

        Assert.Equal(0, Run())

        Assert.Equal({"Song could not be found or copied: " & SongPath("two.m4a")}, WarningMessages.ToArray())
        Assert.Equal(2, IO.Directory.GetFiles(IO.Path.Combine(strOutFolder, "Music"), "*", IO.SearchOption.AllDirectories).Length)
    End Sub

End Class

'The modules share state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out a fresh folder for a run: the test library, whose Locations point at its songs
''' folder, the songs, and an existing output folder; resets the shared state and sets the
''' switches as InitArguments sets them.
''' </summary>
Public Module TestLibrary

    Public strFolder As String
    Public strSongsFolder As String
    Public strOutFolder As String

    Public Sub Prepare(ParamArray strSwitches() As String)
        strFolder = IO.Path.Combine(IO.Path.GetTempPath(), "PlaylistExportTest-" & Guid.NewGuid().ToString("N"))
        strSongsFolder = IO.Path.Combine(strFolder, "songs")
        strOutFolder = IO.Path.Combine(strFolder, "out")
        IO.Directory.CreateDirectory(strSongsFolder)
        IO.Directory.CreateDirectory(strOutFolder)
        For Each strSong As String In {"one song.mp3", "two.m4a", "three.mp3"}
            IO.File.WriteAllText(IO.Path.Combine(strSongsFolder, strSong), strSong)
        Next
        Dim strLibrary As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "Library.xml"))
        IO.File.WriteAllText(IO.Path.Combine(strFolder, "Library.xml"), strLibrary.Replace("SONGFOLDER", strSongsFolder))

        dOptions.Clear()
        ResetRunState()
        SetSwitches("in:" & IO.Path.Combine(strFolder, "Library.xml"), "out:" & strOutFolder)
        SetSwitches(strSwitches)
    End Sub

    ''' <summary>Clears what a run fills, as a new start of the program would have it.</summary>
    Public Sub ResetRunState()
        ErrorMessages.Clear()
        WarningMessages.Clear()
        dMusic.Clear()
        dMusicToCopy.Clear()
        strPlaylistFile = ""
        blnQuietOutput = True
    End Sub

    Public Sub SetSwitches(ParamArray strSwitches() As String)
        For Each strSwitch As String In strSwitches
            Dim i As Integer = InStr(strSwitch, ":")
            If i = 0 Then
                dOptions(LCase(strSwitch)) = ""
            Else
                dOptions(LCase(Left(strSwitch, i - 1))) = Mid(strSwitch, i + 1)
            End If
        Next
    End Sub

    ''' <summary>The lines of a file written in the output folder.</summary>
    Public Function ReadOut(ByVal strName As String) As String()
        Return IO.File.ReadAllLines(IO.Path.Combine(strOutFolder, strName))
    End Function

    ''' <summary>A song's path as the program writes it: its folder with "\" separators.</summary>
    Public Function SongPath(ByVal strSong As String) As String
        Return Replace(strSongsFolder, "/", "\") & "\" & strSong
    End Function

End Module

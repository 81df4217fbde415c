''' <summary>
''' The start of the program and the state that the modules share.
''' </summary>
Public Module modMain

    Public strItunesLibrary As String = ""
    ''' <summary>Full path of the output folder, always ending in "\".</summary>
    Public strOutputFolderAbsolute As String = ""
    ''' <summary>File holding the names of the playlists to export, one a line; "" for none.</summary>
    Public strPlaylistFile As String = ""
    Public blnQuietOutput As Boolean = False
    Public ErrorMessages As New List(Of String)
    Public WarningMessages As New List(Of String)
    ''' <summary>Every song of the library, keyed by TrackID.</summary>
    Public dMusic As New Dictionary(Of String, musicInfo)
    ''' <summary>The songs to copy beside the playlists, keyed by TrackID.</summary>
    Public dMusicToCopy As New Dictionary(Of String, musicInfo)

    Public Function Main() As Integer
        InitArguments()
        blnQuietOutput = getOptionExists("q")

        If getOptionExists("?") Or getOptionExists("help") Then
            displayHelp()
            Return 0
        ElseIf getOptionExists("info") Then
            displayInfo()
            Return 0
        ElseIf getOptionExists("license") Then
            LicensingAgree()
            Return 0
        End If

        If LicensingAgree(True) = False Then
            printErrors()
            Return 1
        End If

        Return Run()
    End Function

    ''' <summary>
    ''' Checks the arguments, imports the library, exports the playlists and copies the songs.
    ''' </summary>
    ''' <returns>the exit code: 1 when an error stopped the run, else 0</returns>
    Public Function Run() As Integer
        If getOptionExists("dump") Then dumpOptions()

        strItunesLibrary = IO.Path.GetFullPath(getOptionString("in"))
        strOutputFolderAbsolute = IO.Path.GetFullPath(getOptionString("out")).TrimEnd("\"c, "/"c) & "\"
        If LCase(getOption("playlists")).EndsWith(".txt") Then strPlaylistFile = getOption("playlists")

        If validateArguments() = False Then Return 1

        LibraryImport()
        If ErrorMessages.Count = 0 Then PlaylistExport()
        If ErrorMessages.Count = 0 Then CopyMusic()
        If ErrorMessages.Count > 0 Then
            printErrors()
            Return 1
        End If

        printWarnings()
        Return 0
    End Function

End Module

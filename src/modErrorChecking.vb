Public Module modErrorChecking
    ''' <summary>
    ''' Collects every problem into ErrorMessages rather than stopping at the first, then prints
    ''' them all once. Returns False whenever ErrorMessages is non-empty at the end, including
    ''' messages added before this call.
    ''' </summary>
    Public Function validateArguments() As Boolean
        'validates all the arguments

        'assume the arguments are good.  if an error exists, change this to false
        Dim blnArgumentsGood As Boolean = True

        'check the input file
        If IO.File.Exists(strItunesLibrary) = False Then
            'the library file doesn't exist.
            'tell the user this is an error
            setError("Cannot find the iTunes Library. Check the filename/permissions & try again")
        End If

        '-------------------------------------------------------------------------------
        'check the output folder

        If IO.Directory.Exists(strOutputFolderAbsolute) = False Then
            'output folder does not exist, ask if we want to create it

            Dim strValue As String = AskQuestion("Output Directory does not exist." & vbCrLf & "Would you like to create it (Y/N)? ")
            ' AskQuestion returns a single lowercased key, so Y or y creates the folder and every
            ' other key counts as no.
            If LCase(strValue) = "y" Then
                'want to create it
                Try
                    IO.Directory.CreateDirectory(strOutputFolderAbsolute)
                Catch
                    setError("Error creating directory.")
                End Try

            Else
                'won't make it by itself.  exit with error
                setError("Output Directory does not exist.")
            End If
        End If

        '-------------------------------------------------------------------------------
        'check the playlist filename

        'only check the if /playlist is present in command line arguments
        If getOptionExists("playlists") Then
            Dim strFilename As String = getOption("playlists")
            '/playlist passed with no parameter
            If strFilename = "" Then
                ' The playlist file itself is checked for existence only when strPlaylistFile is
                ' non-empty.
                setError("/playlist option passed with no values")
            ElseIf strPlaylistFile <> "" Then
                'a specific playlist file was specified; check if it exists
                If IO.File.Exists(strPlaylistFile) = False Then
                    setError("/playlist file not found: " & strPlaylistFile)
                End If
            End If
        End If

        '-------------------------------------------------------------------------------
        'warn if both /relative and /replace are used
        If getOptionExists("replace") And getOptionExists("relative") Then
            setWarning("The /RELATIVE argument is applied before the /REPLACE argument." & vbCrLf & "  you may not receive desired results")
        End If

        '-------------------------------------------------------------------------------
        'validate the /replace option
        If getOptionExists("replace") Then
            Dim strReplace As String = getOptionString("replace")
            ' Text before the first * is the old text and text after it the new, e.g.
            ' "D:\Music*\\nas\music". A lone "*" passes here, but getRelativePath ignores an empty
            ' old text.
            If strReplace = "" Then
                setError("You must specify the text to OldText*NewText")
            ElseIf InStr(strReplace, "*") = 0 Then
                setError("You must use * between the old text and new text")
            End If
        End If

        '-------------------------------------------------------------------------------

        'validate the format
        Select Case LCase(getOptionString("format"))
            ' An empty format, meaning no /FORMAT value, is accepted like the listed playlist
            ' formats.
            Case "", "wpl", "m3u", "m3ue", "m3u8", "m3u8e"
            Case "copyonly"
                'no playlist format, only copy selected files
                'this requires the copy argument
                If getOptionExists("copy") = False Then
                    setError("/FORMAT:copyonly requires use of the /COPY switch")
                End If
            Case Else
                setError("Invalid format specified: " & getOptionString("format"))
        End Select

        '-------------------------------------------------------------------------------
        'check that /stars contains numbers
        If getOptionExists("stars") Then
            Dim strStars As String() = Split(getOptionString("stars"), ";")
            ' Each ;-separated value must be numeric and within 0 to 5 inclusive; fractions such
            ' as 2.5 pass. An empty /STARS value fails the numeric test. The loop stops at the
            ' first bad value, so at most one /STARS error is reported.
            For x As Integer = 0 To UBound(strStars)
                If IsNumeric(strStars(x)) = False Then
                    'not a number
                    setError("/STARS must contain numeric values separated by ;")
                    Exit For
                Else
                    'check if they are 0-5
                    If CDbl(strStars(x)) < 0 Or CDbl(strStars(x)) > 5 Then
                        'not 0-5
                        setError("/STARS values must be 0-5")
                        Exit For
                    End If
                End If
            Next
        End If

        '-------------------------------------------------------------------------------
        'can we create a file in the output folder?
        If ErrorMessages.Count = 0 Then
            ' The permission tests run only when nothing above failed, so the output folder is
            ' known to exist. The name is appended directly, so strOutputFolderAbsolute must
            ' already end with a separator.
            Dim strTestFilename As String = strOutputFolderAbsolute & "~This Is A Test File for the iTunesPlaylistExport program.txt"
            Dim sw As IO.StreamWriter
            Try
                sw = New IO.StreamWriter(strTestFilename)
                sw.WriteLine("this file tests to ensure create permissions to output folder.")
                sw.WriteLine("if this file exists after the program is done, you have")
                sw.WriteLine("permissions to overwrite files.")
                sw.Close()
                sw = Nothing
            Catch
                setError("Error creating a file in the output folder.  Check permissions and try again.")
            End Try

            '-------------------------------------------------------------------------------
            'Can we overwrite an existing file in the output folder?
            Dim sw2 As IO.StreamWriter
            Try
                ' Opening the file from the step above again truncates it, which tests overwriting
                ' rather than creating.
                sw2 = New IO.StreamWriter(strTestFilename)
                sw2.WriteLine("this file tests to ensure overwrite permissions to output folder.")
                sw2.WriteLine("if this file exists after the program is done, you have")
                sw2.WriteLine("permissions to create & overwrite files but delete them.")
                sw2.WriteLine("it's more important to create/overwrite than it is to delete.")
                sw2.Close()
                sw2 = Nothing
            Catch
                setError("Error overwriting existing files in the output folder." & vbCrLf & "  Check permissions and try again")
            End Try

            '-------------------------------------------------------------------------------
            'Can we delete the file in the output folder?
            Try
                ' A failed delete is an error only with /SYNC; otherwise the test file is left
                ' behind and the run continues.
                IO.File.Delete(strTestFilename)
            Catch
                If getOptionExists("sync") Then
                    setError("Unable to delete files in the output folder.  /SYNC deletes unreferenced songs")
                End If
            End Try

            '-------------------------------------------------------------------------------
            'if sync is activated, make sure the program will copy
            If getOptionExists("sync") And getOptionExists("copy") = False Then
                setError("You must use the /COPY switch when you use /SYNC")
            End If

            '-------------------------------------------------------------------------------
            'if sync is activated, can we create the log file?
            If getOptionString("sync") <> "" Then
                ' Runs only when /SYNC carries a value, which is used as the log filename.
                Dim swSyncOutput As IO.StreamWriter
                Try
                    ' Opened with append False, so any earlier log at this path is replaced by a
                    ' fresh header line.
                    swSyncOutput = New IO.StreamWriter(getOptionString("sync"), False)
                    swSyncOutput.WriteLine("# iTunesPlaylistExport /SYNC log file. {0}  Deleted Files:", Now.ToString)
                    swSyncOutput.Close()
                    swSyncOutput = Nothing
                Catch
                    setError("Error creating /SYNC log file" & vbCrLf & "  Check filename and permissions and try again")
                End Try
            End If
        End If

        '-------------------------------------------------------------------------------
        'is the output folder in the My Music folder and is /copy enabled?
        If getOptionExists("copy") Then
            Dim strMyMusicFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
            ' InStr gives the match position and any non-zero position counts as True; the match
            ' is case-sensitive and may occur anywhere in the path.
            If InStr(strOutputFolderAbsolute, strMyMusicFolder) Then
                setWarning("Consider copying music to a folder outside of your ""My Music"" folder" & vbCrLf & "  so that any DLNA devices don't find duplicate songs.")
            End If
        End If

        '-------------------------------------------------------------------------------
        If ErrorMessages.Count > 0 Then
            blnArgumentsGood = False
            printErrors()
        End If

        Return blnArgumentsGood
    End Function
    '-------------------------------------------------------------------------------
    Public Sub setError(ByVal strMsg As String)
        ' Blank or whitespace-only messages are dropped so the error count reflects real errors
        ' only.
        If Trim(strMsg) <> "" Then ErrorMessages.Add(strMsg)
    End Sub
    '-------------------------------------------------------------------------------
    Public Sub setWarning(ByVal strMsg As String)
        If Trim(strMsg) <> "" Then WarningMessages.Add(strMsg)
    End Sub
    '-------------------------------------------------------------------------------
    Public Sub printErrors()

        'output errors caught during passing of command line arguments
        If ErrorMessages.Count > 0 Then
            ' Errors are always printed, whereas warnings are suppressed by /Q or /NOWARN.
            Console.ForegroundColor = ConsoleColor.Red
            Console.WriteLine(vbCrLf & "Errors Exist:")
            Console.Beep()
            For x As Integer = 0 To ErrorMessages.Count - 1
                Console.WriteLine("- " & ErrorMessages(x))
            Next
            Console.ResetColor()
        End If

    End Sub
    '-------------------------------------------------------------------------------
    Public Sub printWarnings()
        'output warnings caught during passing of command line arguments
        If WarningMessages.Count > 0 And getOptionExists("q") = False And getOptionExists("nowarn") = False Then
            Console.WriteLine(vbCrLf & "WARNING(S):")
            Console.ForegroundColor = ConsoleColor.DarkYellow
            For x As Integer = 0 To WarningMessages.Count - 1
                Console.WriteLine("- " & WarningMessages(x))
            Next
            Console.ResetColor()
        End If
    End Sub
End Module

Public Module modCopy

    ''' <summary>
    ''' With /COPY, copies each song queued in dMusicToCopy to the output folder &amp; its
    ''' LocationCopy. With /SYNC, then deletes each file in the copy folder that no queued song
    ''' uses, and with /SYNC:file logs the deleted files there.
    ''' </summary>
    Public Sub CopyMusic()
        If getOptionExists("copy") = False Then Exit Sub

        'destinations of this run, by normalised full path, so /SYNC never deletes them
        Dim dDestinations As New Dictionary(Of String, Boolean)
        Dim nCopied As Integer = 0

        For Each song As musicInfo In dMusicToCopy.Values
            Dim strDestination As String = strOutputFolderAbsolute & song.LocationCopy
            dDestinations(LCase(IO.Path.GetFullPath(strDestination))) = True

            If isFileOpen(strDestination) Then
                setWarning("Song not copied, the destination is open in another program: " & strDestination)
            Else
                Try
                    IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strDestination))
                    IO.File.Copy(song.LocationAbsolute, strDestination, True)
                    nCopied += 1
                Catch
                    setWarning("Song could not be found or copied: " & song.LocationAbsolute)
                End Try
            End If
        Next
        If Not blnQuietOutput Then Console.WriteLine("{0} songs copied.", nCopied)

        '-------------------------------------------------------------------------------
        'delete the songs that no exported playlist uses any more
        If getOptionExists("sync") = False Then Exit Sub

        Dim strCopyFolder As String = strOutputFolderAbsolute & getOptionDefaultValue("copySubFolder")
        Dim strSyncLog As String = getOptionString("sync")
        Dim nDeleted As Integer = 0
        If IO.Directory.Exists(strCopyFolder) Then
            For Each strFile As String In IO.Directory.GetFiles(strCopyFolder, "*", IO.SearchOption.AllDirectories)
                Dim strFullPath As String = IO.Path.GetFullPath(strFile)
                If Not dDestinations.ContainsKey(LCase(strFullPath)) Then
                    Try
                        IO.File.Delete(strFile)
                        nDeleted += 1
                        If strSyncLog <> "" Then
                            IO.File.AppendAllText(strSyncLog, strFullPath & Environment.NewLine)
                        End If
                    Catch
                        setWarning("Could not delete: " & strFile)
                    End Try
                End If
            Next
        End If
        Console.WriteLine("{0} files deleted.", nDeleted)
    End Sub

End Module

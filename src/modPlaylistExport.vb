Imports System.Xml


Public Module modPlaylistExport

    ''' <summary>
    ''' Export playlists in the specified format (copy only, m3u, wpl, ...)
    ''' and add songs to dMusicToCopy if the user wants to copy files later
    ''' </summary>
    Public Sub PlaylistExport()
        Dim playlistArray As New ArrayList()

        'If there is a list specified on the command line, load the array
        If getOptionExists("playlists") Then
            ' When a playlist file name is set, names come one per line from that file, and the
            ' /playlists value itself is not split.
            If strPlaylistFile <> "" Then
                Dim myFile As System.IO.StreamReader
                Try
                    myFile = New System.IO.StreamReader(strPlaylistFile)
                Catch
                    setError( _
                      "Error loading playlist file.  Check permissions and try again:" & vbCrLf & _
                      "  " & strPlaylistFile)
                    Exit Sub
                End Try
                Dim line As String
                Do
                    ' ReadLine returns Nothing at end of file, and that Nothing is added before
                    ' the loop stops.
                    line = myFile.ReadLine()
                    playlistArray.Add(line)
                Loop Until line Is Nothing
                myFile.Close()
                myFile = Nothing
            Else
                ' Names are separated by semicolons, so "Rock;Jazz" selects two playlists.
                ' Matching below ignores case.
                Dim strArrayPlaylists() As String = Split(getOptionString("playlists"), ";")
                For i = 0 To UBound(strArrayPlaylists)
                    playlistArray.Add(strArrayPlaylists(i))
                Next i
                strArrayPlaylists = Nothing
            End If
        End If

        Dim xSettings As New System.Xml.XmlReaderSettings
        Dim xTransform As New System.Xml.Xsl.XslCompiledTransform
        Dim xmlOutputStream As New System.IO.MemoryStream
        Dim docPlaylists As New System.Xml.XmlDocument
        Dim myReader As XmlReader = Nothing

        Try
            ' The embedded "playlists.xsl" must produce playlist elements with a Name attribute
            ' and songs/SongID children, because those are the only paths selected below.
            myReader = XmlReader.Create(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("playlists.xsl"), xSettings)
            xTransform.Load(myReader)
            Dim libSettings As New System.Xml.XmlReaderSettings
            ' XmlReader's default DtdProcessing.Prohibit throws on a DOCTYPE. Ignore lets the
            ' library export load without processing it.
            libSettings.DtdProcessing = DtdProcessing.Ignore
            Using libReader As XmlReader = XmlReader.Create(strItunesLibrary, libSettings)
                xTransform.Transform(New XPath.XPathDocument(libReader), Nothing, xmlOutputStream)
            End Using
            ' Rewind after the transform has written, or Load would start reading at the end of
            ' the stream.
            xmlOutputStream.Seek(0, IO.SeekOrigin.Begin)
            docPlaylists.Load(xmlOutputStream)
        Catch ex As Exception
            ' Any failure here stops the whole export before any playlist file is written.
            setError("Error transforming iTunes Playlists (PlaylistExport.vb).  " & vbCrLf & _
                     "  iTunes may have changed the format of the library." & vbCrLf & _
                     "  Check for a new version of the playlist exporter." & vbCrLf & ex.Message)
            If myReader IsNot Nothing Then myReader.Close()
            xmlOutputStream.Close()
            Exit Sub
        End Try

        myReader.Close()
        myReader = Nothing
        xTransform = Nothing
        xmlOutputStream.Close()
        xmlOutputStream.Dispose()
        xmlOutputStream = Nothing
        Dim nPlaylistsExported As Integer = 0
        Dim strFormat As String = LCase(getOptionString("format"))

        ' Keyed by the lowercased full path, so names that differ only in case count as the same
        ' file.
        Dim dPlaylistFilenameCount As New Dictionary(Of String, Integer)
        Dim nodPlaylist As Xml.XmlNode
        Dim nodSongID As Xml.XmlNode
        Dim playlistSongs As ArrayList

        For Each nodPlaylist In docPlaylists.SelectNodes("//playlist")

            Dim fPlaylistOK As Boolean = False
            'Determine if this playlist is one we want (everything or one in the array)
            'If user did not specify any playlists to export, out them all
            If playlistArray.Count > 0 Then
                For i = 0 To playlistArray.Count - 1
                    If LCase(nodPlaylist.Attributes.GetNamedItem("Name").InnerText) = LCase(playlistArray.Item(i)) Then
                        fPlaylistOK = True
                    End If
                Next
            Else
                fPlaylistOK = True
            End If

            If fPlaylistOK Then

                If Not blnQuietOutput Then
                    Console.Write("Exporting Playlist {0,-42} --> ", nodPlaylist.Attributes.GetNamedItem("Name").InnerText)
                End If

                Dim strPlaylistFilenameAbsolute As String = nodPlaylist.Attributes.GetNamedItem("Name").InnerText

                'Convert filename to acceptable named (no invalid filesystem characters)
                For Each chr As Char In IO.Path.GetInvalidFileNameChars() 'remove illegal characters
                    strPlaylistFilenameAbsolute = Replace(strPlaylistFilenameAbsolute, chr, "_")
                Next

                'don't allow two backslashes in a row (e.g. playlist in subfolder)
                strPlaylistFilenameAbsolute = Replace(strPlaylistFilenameAbsolute, "\\", "\")

                'add out directory to the front of the playlist name
                strPlaylistFilenameAbsolute = strOutputFolderAbsolute & strPlaylistFilenameAbsolute

                'add a number after the filename if we already exported it 
                '   (e.g. song.m3u, song (2).m3u, song (3).m3u
                If dPlaylistFilenameCount.ContainsKey(LCase(strPlaylistFilenameAbsolute)) Then
                    dPlaylistFilenameCount.Item(LCase(strPlaylistFilenameAbsolute)) += 1
                    strPlaylistFilenameAbsolute &= " (" & dPlaylistFilenameCount.Item(LCase(strPlaylistFilenameAbsolute)) & ")"
                Else
                    dPlaylistFilenameCount.Add(LCase(strPlaylistFilenameAbsolute), 1)
                End If

                'LETS EXPORT THE PLAYLIST!! 

                playlistSongs = New ArrayList()

                For Each nodSongID In nodPlaylist.SelectNodes("songs/SongID")
                    playlistSongs.Add(nodSongID.InnerText)
                Next

                'Shuffle the songs order of the array if the user specified the option
                If getOptionExists("shuffle") Then shuffle(playlistSongs, getOptionInt("shuffle"))

                Dim nSongsInPlaylist As Integer = 0
                ' FORMAT WPL
                Select Case strFormat

                    ' An absent format writes WPL.
                    Case "", "wpl"
                        Dim strPlaylistFilenameWithExtension As String = strPlaylistFilenameAbsolute & ".wpl"

                        Dim settings As New System.Xml.XmlWriterSettings()
                        settings.Indent = True

                        Dim writerPlaylist As XmlWriter = Nothing
                        Try
                            writerPlaylist = XmlWriter.Create(strPlaylistFilenameWithExtension, settings)
                            writerPlaylist.WriteStartDocument()
                            writerPlaylist.WriteStartElement("smil")
                            writerPlaylist.WriteStartElement("head")
                            writerPlaylist.WriteElementString("author", "iTunes Playlist Exporter")
                            writerPlaylist.WriteElementString("title", nodPlaylist.Attributes.GetNamedItem("Name").InnerText)
                            writerPlaylist.WriteEndElement()
                            writerPlaylist.WriteStartElement("body")
                            writerPlaylist.WriteStartElement("seq")

                            For songIndex As Integer = 0 To playlistSongs.Count - 1
                                Dim strSongID As String = CStr(playlistSongs.Item(songIndex))
                                ' Songs not marked IncludeSong are left out of both the file and
                                ' the count.
                                If dMusic.Item(strSongID).IncludeSong Then
                                    writerPlaylist.WriteStartElement("media")
                                    writerPlaylist.WriteAttributeString("src", getSongPath(strSongID))
                                    writerPlaylist.WriteEndElement()

                                    ' Songs are queued for copying only as they are written, so
                                    ' excluded songs are never copied.
                                    prepCopy(dMusic.Item(strSongID))
                                    nSongsInPlaylist += 1
                                End If
                            Next songIndex 'end foreach

                            ' These close seq, body and smil; head was closed earlier.
                            writerPlaylist.WriteEndElement()
                            writerPlaylist.WriteEndElement()
                            writerPlaylist.WriteEndElement()
                            writerPlaylist.WriteEndDocument()
                            writerPlaylist.Flush()
                            writerPlaylist.Close()
                        Catch ex As Exception
                            setError("Error writing playlist:" & vbCrLf & _
                                     "  " & strPlaylistFilenameWithExtension & vbCrLf & "  " & ex.Message)
                        Finally
                            ' Closed on the error path too, so the file is released with what was
                            ' written; a failure to close is part of the error reported above.
                            Try
                                If writerPlaylist IsNot Nothing Then writerPlaylist.Close()
                            Catch
                            End Try
                            writerPlaylist = Nothing
                        End Try
                        settings = Nothing
                        '=====================================================================================================


                        'FORMAT M3U
                    Case "m3u", "m3ue", "m3u8", "m3u8e"

                        Dim FOut As System.IO.StreamWriter = Nothing
                        Dim strPlaylistFilenameWithExtension As String = strPlaylistFilenameAbsolute & ".m3u"

                        Try

                            ' Any format containing "8" writes a .m3u8 file with Encoding.UTF8,
                            ' which emits a byte order mark. The others use the StreamWriter
                            ' default encoding.
                            If InStr(strFormat, "8") > 0 Then
                                strPlaylistFilenameWithExtension = strPlaylistFilenameAbsolute & ".m3u8"
                                FOut = New System.IO.StreamWriter(strPlaylistFilenameWithExtension, False, System.Text.Encoding.UTF8)
                            Else
                                FOut = New System.IO.StreamWriter(strPlaylistFilenameWithExtension)
                            End If

                            ' The extended header has to be the first line of the file.
                            If strFormat = "m3ue" Or strFormat = "m3u8e" Then 'extended m3u format
                                FOut.WriteLine("#EXTM3U")
                            End If

                            For songIndex As Integer = 0 To playlistSongs.Count - 1
                                Dim strSongID As String = CStr(playlistSongs.Item(songIndex))
                                If dMusic.Item(strSongID).IncludeSong Then

                                    If (strFormat = "m3ue") Or (strFormat = "m3u8e") Then
                                        'write extended track info (song length, artist, title)
                                        FOut.WriteLine("#EXTINF:" & _
                                                       CInt(dMusic.Item(strSongID).TrackLength) & ", " & _
                                                       dMusic.Item(strSongID).Artist & " - " & _
                                                       dMusic.Item(strSongID).TrackTitle)
                                    End If
                                    'write the song path
                                    FOut.WriteLine(getSongPath(strSongID))

                                    prepCopy(dMusic.Item(strSongID))

                                    nSongsInPlaylist += 1

                                End If
                            Next songIndex 'next song in this playlist
                            FOut.Close()

                        Catch ex As Exception
                            setError("Error writing playlist:" & vbCrLf & _
                                     "  " & strPlaylistFilenameWithExtension & vbCrLf & "  " & ex.Message)
                        Finally
                            ' Closed on the error path too, as the WPL writer above.
                            Try
                                If FOut IsNot Nothing Then FOut.Close()
                            Catch
                            End Try
                            FOut = Nothing
                        End Try

                    ' This format writes no playlist file. Songs are only queued when /copy is
                    ' also given, because prepCopy checks for it.
                    Case "copyonly"

                        For songIndex As Integer = 0 To playlistSongs.Count - 1
                            Dim strSongID As String = CStr(playlistSongs.Item(songIndex))
                            If dMusic.Item(strSongID).IncludeSong Then

                                'Add to copy list (check for duplicates)
                                prepCopy(dMusic.Item(strSongID))
                                nSongsInPlaylist += 1

                            End If
                        Next songIndex 'next song in this playlist

                End Select
                If Not blnQuietOutput Then Console.WriteLine("{0,7} songs", nSongsInPlaylist)
                nPlaylistsExported += 1
            End If 'endif fPlaylistOK
        Next nodPlaylist 'next playlist
        dPlaylistFilenameCount = Nothing
        docPlaylists = Nothing
        nodPlaylist = Nothing
        nodSongID = Nothing
        playlistSongs = Nothing
        playlistArray = Nothing

        If Not blnQuietOutput Then Console.WriteLine()
        Console.WriteLine("{0} playlists exported.", nPlaylistsExported)
    End Sub


    Public Sub prepCopy(ByVal songInfo As musicInfo)
        If getOptionExists("copy") Then
            ' Keyed by TrackID, so a song that appears in several playlists is copied once.
            If Not dMusicToCopy.ContainsKey(songInfo.TrackID) Then
                dMusicToCopy.Add(songInfo.TrackID, songInfo)
            End If
        End If
    End Sub
    Public Function getSongPath(ByVal strSongID As String) As String
        Dim strSongPath As String

        'figure out where the song is pointing to, put it in strSongPath
        If getOptionExists("copy") Then
            strSongPath = dMusic.Item(strSongID).LocationCopy
        ElseIf getOptionExists("relative") Then
            strSongPath = dMusic.Item(strSongID).LocationRelative
        Else
            strSongPath = dMusic.Item(strSongID).LocationAbsolute
        End If

        'After we figure out where the song is going, see if the user asked us to swap out
        'one part of the path with another part.
        '...changing C:\OldFolders\ to T:\NewLocation
        Dim strReplace As String = getOptionString("replace")
        ' The value is "from*to" and only a case-insensitive prefix is swapped. For example,
        ' "C:\Old\*T:\New\" turns "C:\Old\a.mp3" into "T:\New\a.mp3".
        If strReplace <> "" Then
            Dim strReplaceFrom As String = Left(strReplace, InStr(strReplace, "*") - 1)
            Dim strReplaceWith As String = Mid(strReplace, InStr(strReplace, "*") + 1)

            If strReplaceFrom <> "" And Left(LCase(strSongPath), Len(strReplaceFrom)) = LCase(strReplaceFrom) Then
                strSongPath = strReplaceWith & Mid(strSongPath, Len(strReplaceFrom) + 1)
            End If
        End If

        Return strSongPath
    End Function

    ''' <summary>
    ''' Given an XML-Node object and an attribute name (e.g PlaylistID), then get the value of the attribute.
    ''' Do not error out if the attribute or value does not exist
    ''' </summary>
    ''' <param name="xNode">XML Node (e.g. a playlist in the XML file)</param>
    ''' <param name="strAttributeName">name of attribute</param>
    ''' <returns>Attribute value if it exists, otherwise "" </returns>
    Public Function getAttribute(ByVal xNode As Xml.XmlNode, ByVal strAttributeName As String) As String
        Try
            Return xNode.Attributes.GetNamedItem(strAttributeName).InnerText
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Shuffle the array
    ''' </summary>
    ''' <param name="myArrayList">ArrayList object passed by reference to be shuffled</param>
    ''' <param name="nPasses">how many times to shuffle</param>
    Public Sub shuffle(ByRef myArrayList As ArrayList, Optional ByVal nPasses As Integer = 1)
        ' A pass count below 1 leaves the list untouched.
        If nPasses < 1 Then Exit Sub
        Dim tmpArray As New ArrayList
        Dim randomNumberIndex As Integer
        Dim RandomNumberObject As New Random

        While myArrayList.Count > 0
            ' Next(1, Count + 1) returns 1..Count; subtracting 1 gives a valid index from 0 to
            ' Count - 1.
            randomNumberIndex = RandomNumberObject.Next(1, myArrayList.Count + 1) - 1
            tmpArray.Add(myArrayList.Item(randomNumberIndex))
            myArrayList.RemoveAt(randomNumberIndex)
        End While

        ' Each extra pass reshuffles the previous result, so nPasses = 4 gives four passes.
        If nPasses > 1 Then shuffle(tmpArray, nPasses - 1)
        ' ByRef is needed because the caller receives a new list. The list that was passed in has
        ' been emptied.
        myArrayList = tmpArray
    End Sub
    Public Function isFileOpen(ByVal myFile As String) As Boolean
        If Not System.IO.File.Exists(myFile) Then Return False

        ' get a file handle
        Try
            ' FileShare.None fails if any other handle is open. Any failure, including access
            ' denied, is reported as open.
            Dim myfilehandle As System.IO.FileStream = System.IO.File.Open(myFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
            myfilehandle.Close()
            myfilehandle.Dispose()
            myfilehandle = Nothing
            Return False ' could open file so not locked
        Catch ex As System.IO.IOException
            Return True ' file locked
        Catch ex As Exception
            Return True
        End Try
    End Function


End Module

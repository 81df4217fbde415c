Public Module modLibraryImport
    ''' <summary>
    ''' Fills dMusic with one musicInfo per library track, keyed by TrackID. On a transform failure
    ''' it records an error and returns without adding anything.
    ''' </summary>
    Public Sub LibraryImport()

        If blnQuietOutput = False Then Console.Write("Loading {0,-51} ", "Library")


        Dim xslTransform As New Xml.Xsl.XslCompiledTransform()

        '-------------------------------------------------------------------------------
        'transform library

        Dim strmXSLTransform As New System.IO.MemoryStream
        Dim xmlLibrary As New Xml.XmlDocument
        Dim xrdXsl As System.Xml.XmlReader = Nothing
        Try
            xrdXsl = System.Xml.XmlReader.Create( _
                System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("library.xsl"), _
                New Xml.XmlReaderSettings())

            xslTransform.Load(xrdXsl)
            ' DTDs are ignored and no resolver is set, so a DOCTYPE in the library is skipped
            ' rather than fetched or processed.
            Using xrdLibrary As System.Xml.XmlReader = System.Xml.XmlReader.Create(strItunesLibrary, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Ignore, .XmlResolver = Nothing})
                xslTransform.Transform(New System.Xml.XPath.XPathDocument(xrdLibrary), Nothing, strmXSLTransform)
            End Using
            ' Rewind so Load reads the transformed XML from the start; WriteTo copies the whole
            ' buffer regardless of position.
            strmXSLTransform.Seek(0, IO.SeekOrigin.Begin)


            'write the transformed document to disk for debugging
            If getOptionExists("kt") Then
                Dim fsTransformed As New IO.FileStream(strOutputFolderAbsolute & "LibraryTransformed.xml", IO.FileMode.Create)
                strmXSLTransform.WriteTo(fsTransformed)
                fsTransformed.Close()
                fsTransformed = Nothing
            End If

            'load the transformed iTunes document
            xmlLibrary.Load(strmXSLTransform)

        Catch ex As Exception
            setError("Error transforming iTunes library (LibraryImport.vb).  " & vbCrLf & "  iTunes may have changed the format of the library." & vbCrLf & "  Check for a new version of the playlist exporter." & vbCrLf & ex.Message)
            If xrdXsl IsNot Nothing Then xrdXsl.Close()
            strmXSLTransform.Close()
            Exit Sub
        End Try

        'close the input file
        xrdXsl.Close()
        xrdXsl = Nothing

        'clear variables
        xslTransform = Nothing
        strmXSLTransform.Close()
        strmXSLTransform.Dispose()
        strmXSLTransform = Nothing

        '-------------------------------------------------------------------------------
        'load the library into the Library dictionary

        Dim nodLibSong As System.Xml.XmlNode
        Dim strExcludedTypes() As String = getOptionString("excludeType").Split(";")
        ' Both lists are split even when the option is absent; strStars is only read when /STARS
        ' is present.
        Dim strStars() As String = getOptionString("stars").Split(";")
        Dim blnRatingMatch As Boolean
        Dim strRating As String
        Dim x As Integer

        'create music info variables
        Dim objMusicInfo As New musicInfo

        For Each nodLibSong In xmlLibrary.SelectNodes("//track")
            ' A new object is needed on each pass because dMusic stores the reference; reusing one
            ' would make every entry the same song.
            objMusicInfo = New musicInfo
            Try
                ' A track without Track_ID throws here and falls through to the outer Catch, which
                ' prints it and skips the Add.
                objMusicInfo.TrackID = nodLibSong.Attributes.GetNamedItem("Track_ID").InnerText
                objMusicInfo.TrackTitle = getAttribute(nodLibSong, "Name")
                'some songs don't have a location, despite being in the library xml.
                'if that is the case, omit the song
                Try
                    ' GetNamedItem returns Nothing when the attribute is absent, so InnerText
                    ' throws and the song is excluded. It is still added to dMusic with
                    ' LocationAbsolute left unset.
                    objMusicInfo.LocationAbsolute = nodLibSong.Attributes.GetNamedItem("Location").InnerText
                Catch
                    objMusicInfo.IncludeSong = False
                End Try

                If objMusicInfo.IncludeSong Then
                    'do tests that rely on location be known
                    objMusicInfo.LocationAbsolute = Replace(objMusicInfo.LocationAbsolute, "file://localhost/", "")

                    'change the directory separator characters to Windows standard
                    objMusicInfo.LocationAbsolute = Replace(objMusicInfo.LocationAbsolute, "/", "\")

                    'unescape special characters (space, %, etc)
                    objMusicInfo.LocationAbsolute = Uri.UnescapeDataString(objMusicInfo.LocationAbsolute)

                    'set the relative file location
                    objMusicInfo.LocationRelative = getRelativePath(objMusicInfo.LocationAbsolute, strOutputFolderAbsolute)

                    'the copy uses relative location
                    objMusicInfo.LocationCopy = getCopytoPath(objMusicInfo.LocationRelative, objMusicInfo.LocationAbsolute)

                    'if the file is excluded by file type, mark as excluded
                    Dim strExtension As String = LCase(Mid$(objMusicInfo.LocationAbsolute, InStrRev(objMusicInfo.LocationAbsolute, ".") + 1))
                    ' The extension is the text after the last dot, lowercased; a path with no dot
                    ' yields the whole path. Any exact match with an /excludeType entry excludes
                    ' the song, so only lowercase entries can match.
                    For x = 0 To UBound(strExcludedTypes)
                        If strExtension = strExcludedTypes(x) Then
                            objMusicInfo.IncludeSong = False
                        End If
                    Next
                End If

                objMusicInfo.Artist = getAttribute(nodLibSong, "Artist")
                objMusicInfo.AlbumName = getAttribute(nodLibSong, "Album")
                objMusicInfo.AlbumArtist = getAttribute(nodLibSong, "Album_Artist")

                'iTunes keeps track length in milliseconds
                Try
                    ' "/" is floating division, so 215433 ms gives 215.433 seconds. A value CInt
                    ' cannot convert leaves the length at 0.
                    objMusicInfo.TrackLength = CInt(getAttribute(nodLibSong, "Total_Time")) / 1000
                Catch
                    objMusicInfo.TrackLength = 0
                End Try

                '-------------------------------------------------------------------------------
                'if using stars to filter out songs, see if any apply to this song.
                If getOptionExists("stars") And objMusicInfo.IncludeSong Then
                    blnRatingMatch = False
                    strRating = getAttribute(nodLibSong, "Rating")
                    If strRating = "" Then strRating = "0"
                    ' Each /STARS value is scaled by 20 and compared as text with the rating, e.g.
                    ' 4 gives "80" and 2.5 gives "50". An unrated song counts as "0", so a value
                    ' of 0 selects unrated songs.
                    For x = 0 To UBound(strStars)
                        'ratings are 5 = 100, 4=80, 3=60, 2=40, 1=20
                        If CStr(CDbl(strStars(x)) * 20) = strRating Then
                            'rating match is found.  check the rest of the song options.
                            blnRatingMatch = True
                            Exit For
                        End If
                    Next x
                    If blnRatingMatch = False Then
                        'no rating match
                        objMusicInfo.IncludeSong = False
                    End If

                End If '/stars

                '-------------------------------------------------------------------------------
                'exclude songs unchecked in iTunes
                If getOptionExists("checked") And objMusicInfo.IncludeSong Then
                    Try
                        ' An empty Disabled attribute excludes the song; when the attribute is
                        ' absent the exception is swallowed and the song stays included.
                        If nodLibSong.Attributes.GetNamedItem("Disabled").InnerText = "" Then
                            objMusicInfo.IncludeSong = False
                        End If
                    Catch
                    End Try
                End If

                ' A repeated TrackID makes Add throw; the Catch prints the track and the first
                ' entry is kept. Excluded songs are added too, with IncludeSong False.
                dMusic.Add(objMusicInfo.TrackID, objMusicInfo)

            Catch
                Console.WriteLine("Error TrackID: " & objMusicInfo.TrackID & "- Title: " & objMusicInfo.TrackTitle & "- Location: '" & objMusicInfo.LocationAbsolute & "'")
            End Try
        Next

        'clear variables
        objMusicInfo = Nothing
        nodLibSong = Nothing
        strExcludedTypes = Nothing
        xmlLibrary = Nothing

        If blnQuietOutput = False Then
            Console.WriteLine("====> {0,7} songs", dMusic.Count)
        End If
    End Sub
    '-------------------------------------------------------------------------------
    Public Function getCopytoPath(ByVal strRelative As String, ByVal strAbsolute As String) As String

        ' The file location is tricky
        ' If the user is on another drive or server outside of the playlist folder
        '    there is a problem
        ' for a directory structure like this:
        ' \\server\music\playlist\file.mp3
        ' ../file.mp3 would be "..\..\..\music\playlist\file.mp3"
        ' going up the chain to the root isn't allowed
        ' so the approach is to copy the file to a subfolder in the playlist folder (called "otherfolders" by default)
        ' for filesystem structure like this:
        ' C:\music\playlist
        ' C:\otherfolder
        ' C:\music\otherfolder
        '\\server\music
        '\\otherserver\music
        Dim strCopyTo As String = getOptionDefaultValue("copySubFolder")

        'if the relative and absolute paths aren't the same, then the file is on another mount/server
        Dim strTmpAbsolute As String = Replace(strRelative, "..\", "")

        ' Every "..\" is stripped, wherever it occurs. A related path then differs from the
        ' absolute one and is kept under the copy folder, e.g. "..\a\song.mp3" gives copy folder &
        ' "a\song.mp3". A path getRelativePath could not relate comes back unchanged and falls to
        ' the branches below.
        If strAbsolute <> strTmpAbsolute Then
            '========================================================================================
            'the file is on a different machine (probably)
            'since iTunes requires contiguity with it's music folder and playlists
            'the files are just copied down to this level and then organized from there
            strCopyTo = strCopyTo & strTmpAbsolute

        ElseIf Left(strTmpAbsolute, 2) = "\\" Then
            '========================================================================================
            'separate folder where files are stored locally
            'the folder is a server and must be resolved.
            strCopyTo = strCopyTo & "_" & Mid(strTmpAbsolute, 3)

        ElseIf Mid(strTmpAbsolute, 2, 1) = ":" Then
            '========================================================================================
            'separate file system, but actually on the same machine
            strCopyTo = strCopyTo & "_" & Replace(strTmpAbsolute, ":", "-drive")
        Else
            '========================================================================================
            'the file is reachable from the playlist folder
            strCopyTo = strCopyTo & Replace(strTmpAbsolute, "\\", "_")
            strCopyTo = Replace(strCopyTo, ":", "_")
        End If
        ' Examples: "\\server\music\x.mp3" gives copy folder & "_server\music\x.mp3", and
        ' "D:\x.mp3" gives copy folder & "_D-drive\x.mp3".
        Return strCopyTo
    End Function
    '-------------------------------------------------------------------------------
    Public Function getRelativePath(ByVal strMyPath As String, ByVal strRelativeTo As String) As String
        ' Function:    	GetRelativePath()
        ' Purpose:      This function returns a relative path of one path to another.
        ' Parameters:   strMyPath (this is the path to be converted to relative),
        '               strRelativeTo specifies the relative base path. 

        'apply the /replace option if it matches the start of the path
        Dim strReplace As String = getOptionString("replace")
        Dim strReplaceWith As String, strReplaceText As String
        If strReplace <> "" Then
            ' Splits at the first "*", so later asterisks belong to the new text. When the old
            ' text prefixes the path, ignoring case, it is swapped for the new text and the
            ' relative computation is skipped.
            strReplaceText = Left$(strReplace, InStr(strReplace, "*") - 1)
            strReplaceWith = Mid$(strReplace, InStr(strReplace, "*") + 1)
            If strReplaceText <> "" And Left$(LCase(strMyPath), Len(strReplaceText)) = LCase$(strReplaceText) Then
                'replacement path must be specified.. both parameters accepted.
                getRelativePath = strReplaceWith & Mid$(strMyPath, Len(strReplaceText) + 1)
                Exit Function
            End If
        End If

        getRelativePath = ""

        'do initial checks
        Dim bFoundRelative As Boolean = False
        'must be relative to a folder, must end in \
        If Microsoft.VisualBasic.Right(strRelativeTo, 1) <> "\" Then
            ' The trailing "\" leaves an empty last element when the base is split below, which is
            ' why the ".." loop stops one short of UBound(strRel).
            strRelativeTo = strRelativeTo & "\"
        End If

        Dim iAnchor As Integer  'index to where the paths are different
        'This is the same drive
        If (Mid$(strMyPath, 2, 1) = ":" And Left$(strMyPath, 2).ToLower() = Left$(strRelativeTo, 2).ToLower()) Then
            bFoundRelative = True
            ' Same drive letter, ignoring case; comparison starts at the third character, the
            ' first "\".
            iAnchor = 3
        End If

        'this is a network share
        Dim iPos As Integer
        If (Left$(strMyPath, 2) = "\\") Then
            Dim iBackSlashCount As Integer = 0
            ' For a UNC base the second "\" after the leading "\\" ends the share name, e.g.
            ' position 15 in "\\server\music\playlist\". Server and share must both match,
            ' ignoring case.
            For iPos = 3 To Len(strRelativeTo)
                If (Mid$(strRelativeTo, iPos, 1) = "\") Then
                    iBackSlashCount = iBackSlashCount + 1
                End If
                If (iBackSlashCount = 2) Then   'network path-have reached the first token
                    If (Left$(strMyPath, iPos).ToLower() = Left$(strRelativeTo, iPos).ToLower()) Then
                        'implied else-not relative path
                        bFoundRelative = True
                        iAnchor = iPos + 1
                    End If
                    Exit For
                End If
            Next
        End If

        'no where to go!
        ' ensures that same path is returned back
        If (bFoundRelative = False) Then
            ' Different drives or shares, or a path with neither a drive letter nor a leading
            ' "\\", come back unchanged.
            getRelativePath = strMyPath
            Exit Function
        End If

        'break the files into arrays.
        Dim strMy() As String = Mid$(strMyPath, iAnchor).Split("\")
        Dim strRel() As String = Mid$(strRelativeTo, iAnchor).Split("\")
        Dim iMin As Integer = UBound(strMy)

        If UBound(strRel) < iMin Then iMin = UBound(strRel)

        For iPos = 0 To iMin
            If LCase(strRel(iPos)) <> LCase$(strMy(iPos)) Then Exit For
        Next
        Dim iUndo As Integer
        For iUndo = iPos To UBound(strRel) - 1
            'add the .. to the folder for every item left in the **strRelativeTo** file but not in **strMyPath**
            getRelativePath = getRelativePath & "..\"
        Next

        'add all folders from **strMyPath** still remaining.
        For iUndo = iPos To UBound(strMy) - 1
            getRelativePath = getRelativePath & strMy(iUndo) & "\"
        Next
        ' After the loop iUndo is one past the last folder, normally the file name, which is
        ' appended without a trailing "\".
        getRelativePath = getRelativePath & strMy(iUndo)
    End Function

    '-------------------------------------------------------------------------------
    'information about one song
    Public Class musicInfo
        Public TrackID As String
        Public LocationAbsolute As String
        Public LocationRelative As String
        Public LocationCopy As String
        Public TrackTitle As String
        Public TrackLength As Decimal
        Public Artist As String
        Public AlbumName As String
        Public AlbumArtist As String
        ''' <summary>
        ''' Every song starts included; the import clears this for a missing location, an excluded
        ''' type, a rating mismatch or an unchecked song.
        ''' </summary>
        Public IncludeSong As Boolean = True
    End Class
End Module

Public Module modoptions

    Public dOptions As New Dictionary(Of String, String)
    ''' <summary>
    ''' Read the arguments from the command line and place the names and values in the option dictionary
    ''' </summary>
    ''' <returns>true if all went well, false if problems</returns>
    Public Function InitArguments() As Boolean
        ' Every "/" starts a new switch, so "/in:C:\lib.xml /shuffle:2" splits into "",
        ' "in:C:\lib.xml " and "shuffle:2". A value that itself contains "/" is cut at that point.
        Dim strCommandLineArguments As String() = Split(Trim(Command()), "/")
        Dim fReturn As Boolean = True
        Dim strOptionName As String, strOptionValue As String
        For i = 1 To UBound(strCommandLineArguments) 'zero holds the text before the first switch, so skip that
            Dim strOption As String = Trim(strCommandLineArguments(i))

            ' Only the first colon separates name from value, so "in:C:\lib.xml" gives the name
            ' "in" and the value "C:\lib.xml".
            If InStr(strOption, ":") > 0 Then
                strOptionName = LCase(Trim(Left(strOption, InStr(strOption, ":") - 1)))
                strOptionValue = Trim(Mid(strOption, InStr(strOption, ":") + 1))
            Else
                strOptionName = LCase(strOption)
                strOptionValue = ""
            End If

			' Names are stored lowercase, so "/OUT" and "/out" are the same switch. A repeat with
			' the same value is accepted; a different value fails and the first value is kept.
			If dOptions.ContainsKey(strOptionName) Then
				If strOptionValue <> dOptions.Item(strOptionName) Then
					setError("/" & UCase(strOptionName) & " switch specified more than once with different values")
					fReturn = False
				End If
			Else
				dOptions.Add(LCase(strOptionName), strOptionValue)
			End If
		Next i

        Return fReturn
    End Function
    ''' <summary>
    ''' Returns the named option as a int.
    ''' if not found or not a int, returns the default value for the option
    ''' </summary>
    ''' <param name="strOptionName">command line option (e.g. out)</param>
    ''' <returns>int value or the default value</returns>
    Public Function getOptionInt(ByVal strOptionName As String) As Integer
        Dim strTemp As String = getOption(strOptionName)
        ' A missing, bare or non-numeric value, or one beyond the Integer range, falls back to
        ' the default, so "/shuffle" and "/shuffle:x" both give 4.
        If IsNumeric(strTemp) AndAlso Math.Abs(CDbl(strTemp)) <= Integer.MaxValue Then
            Return CInt(strTemp)
        Else
            Return CInt(getOptionDefaultValue(strOptionName))
        End If
    End Function
    Public Function getOptionString(ByVal strOptionName As String) As String
        Dim strTemp As String = getOption(strOptionName)
        ' An empty value, as from a bare "/out", is treated the same as an absent switch.
        If strTemp = "" Then
            strTemp = getOptionDefaultValue(strOptionName)
        End If
        Return strTemp
    End Function
    Public Function getOptionExists(ByVal strOptionName As String) As Boolean
        Return dOptions.ContainsKey(LCase(strOptionName))
    End Function

    ''' <summary>
    ''' If the user does not supply a value for the specified option, then provide a default value.
    ''' </summary>
    ''' <param name="strOptionName">name of option (e.g. "out")</param>
    ''' <returns>value for option (e.g. "C:\out folder")</returns>
    Public Function getOptionDefaultValue(ByVal strOptionName As String) As String
        Select Case LCase(strOptionName)
            Case "in"
                'C:\Documents and Settings\<user>\My Documents\My Music\iTunes\iTunes Music Library.xml
                Return Environment.GetFolderPath(Environment.SpecialFolder.MyMusic) & "\iTunes\iTunes Music Library.xml"
            Case "out"
                'C:\Documents and Settings\<user>\My Documents\My Music\iTunes\PlaylistsExported\
                Dim strInputPathAbsolute As String = System.IO.Path.GetFullPath(getOptionString("in"))
                Return IO.Path.GetDirectoryName(strInputPathAbsolute) & "\PlaylistsExported\"
            Case "shuffle"
                Return "4"
            Case "copysubfolder"
                Return "Music\"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' For a given command line option (e.g. out), 
    ''' return the value specified (e.g. "Long Path")
    ''' </summary>
    ''' <param name="strOptionName">name of command line option</param>
    ''' <returns>value for that option on the command line</returns>
    Public Function getOption(ByVal strOptionName As String) As String
        Try
            ' A name that is not present makes Item throw, and that becomes "".
            Return dOptions.Item(LCase(strOptionName))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' dump the command line options to the screen.  
    ''' Good for debugging.
    ''' </summary>
    Public Sub dumpOptions()
        Console.WriteLine("                         COMMAND LINE --> OPTION DUMP")
        Console.WriteLine("                         ============================")

        For Each item As KeyValuePair(Of String, String) In dOptions
            Console.WriteLine("{0}={1}", item.Key, item.Value)
        Next
    End Sub

End Module

''' <summary>
''' Console helpers that prompt for a single keystroke and print text read from resources embedded
''' in the executable. displayHelp, displayInfo and LicensingAgree each read a named manifest
''' resource to the end and write it out. Help text first gets its %defaultinput% and
''' %defaultoutput% placeholders filled from option defaults. LicensingAgree uses AskQuestion for
''' its Y/N prompt and records acceptance as the current time in a registry value, which later calls
''' with blnVerify set accept when it parses as a date. Failures go to setError and setWarning
''' rather than being thrown.
''' </summary>
Public Module modMisc
    Public Function AskQuestion(ByVal strQuestion As String) As String
        Dim strResponse As String
        Console.Beep()
        Console.ForegroundColor = ConsoleColor.Cyan
        Console.Write(strQuestion & " ")
        Console.ResetColor()
        ' ReadKey returns after one keystroke without Enter, so the answer is a single character,
        ' lowercased so callers can compare with "y"; the key is echoed, so the WriteLine after it
        ' ends the prompt line.
        strResponse = LCase(Console.ReadKey().KeyChar)
        Console.WriteLine()

        Return strResponse
    End Function
    '-------------------------------------------------------------------------------
    Public Sub displayHelp()

        Dim srHelp As New System.IO.StreamReader( _
            System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("help.txt"))
        Dim strHelp As String = srHelp.ReadToEnd()
        srHelp.Close()
        srHelp.Dispose()
        srHelp = Nothing
        ' Placeholders are swapped for the option defaults, so the help always shows the current
        ' default input and output.
        strHelp = Replace(strHelp, "%defaultinput%", getOptionDefaultValue("in"))
        strHelp = Replace(strHelp, "%defaultoutput%", getOptionDefaultValue("out"))
        ' %exe% becomes the program's path as it was started.
        strHelp = Replace(strHelp, "%exe%", Environment.GetCommandLineArgs()(0))
        Console.Write(strHelp)
    End Sub
    '-------------------------------------------------------------------------------
    Public Sub displayInfo()
        Dim srInfo As New System.IO.StreamReader( _
            System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("info.txt"))

        Dim strInfo As String = srInfo.ReadToEnd()

        srInfo.Close()
        srInfo.Dispose()
        srInfo = Nothing
        Console.Write(strInfo)
    End Sub
    '-------------------------------------------------------------------------------
    Public Function LicensingAgree(Optional ByVal blnVerify As Boolean = False) As Boolean

        ' Any stored value that IsDate accepts counts as agreement; a missing or unparsable value
        ' falls through to showing the license and asking.
        If blnVerify Then
            'verify the licensing has been previously been agreed to
            'simplifies building automation
            If IsDate(GetRegistryKeyValue("LicenseAgree")) Then
                'previously agreed to
                Return True
            End If
        End If

        '-------------------------------------------------------------------------------
        'display license

        Dim srLicense As New System.IO.StreamReader( _
            System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("license.txt"))

        Dim strLicense As String = srLicense.ReadToEnd()

        srLicense.Close()
        srLicense.Dispose()
        srLicense = Nothing
        Console.WriteLine(strLicense)

        '-------------------------------------------------------------------------------
        'if the program only displays the license, do not ask to agree

        If blnVerify = False Then
            Return False
        End If


        Console.WriteLine("-------------------------------------------------------------------------------")
        Dim strAgree As String = AskQuestion("Do you agree to these terms and conditions (Y/N)? ")
        If LCase(strAgree) = "y" Then
            Try
                ' Now is stored so the value passes IsDate on the next verifying run; if saving
                ' fails it only warns, and the user's yes still returns True.
                SetRegistryValue("LicenseAgree", Now)
            Catch
                setWarning("Could not save your agreement to licensing terms." & vbCrLf & "  You may need to use the /AGREE argument to avoid agreeing on each run")
            End Try

            'return yes, the user has agreed
            Return True
        Else
            'won't agree.  exit
            setError("You must agree to the terms and conditions to use this program")
            Return False
        End If
    End Function
End Module

''' <summary>
''' These tests check that help, info and licence texts are printed, and that LicensingAgree(True)
''' goes on without printing once the registry records an agreement.
''' </summary>
Public Class TextsAndLicenceTests

    ''' <summary>
    ''' Console.Out is restored in Finally even when display throws, so later tests still print to
    ''' the real console.
    ''' </summary>
    Private Function Captured(ByVal display As Action) As String
        Dim oldOut As IO.TextWriter = Console.Out
        Dim sw As New IO.StringWriter
        Console.SetOut(sw)
        Try
            display()
        Finally
            Console.SetOut(oldOut)
        End Try
        Return sw.ToString()
    End Function

    <Fact>
    Public Sub Displays_PrintTheirTexts()
        Prepare()

        Dim strHelp As String = Captured(AddressOf displayHelp)
        Assert.Contains("/PLAYLISTS", strHelp)
        Assert.Contains(getOptionDefaultValue("in"), strHelp)
        Assert.Contains(getOptionDefaultValue("out"), strHelp)
        ' The help must show the default in and out values, and no "%" may remain in it.
        Assert.DoesNotContain("%", strHelp)

        Assert.Contains("music library", Captured(AddressOf displayInfo))

        Dim blnAgreed As Boolean = True
        Assert.Contains("without warranty", Captured(Sub() blnAgreed = LicensingAgree()))
        Assert.False(blnAgreed)
    End Sub

    <Fact>
    Public Sub LicensingAgree_GoesOnWithoutAskingOnceAgreed()
        Prepare()
        ' The earlier registry value is saved and written back in Finally, so the test leaves the
        ' setting as it found it.
        Dim objBefore As Object = GetRegistryKeyValue("LicenseAgree")
        Try
            SetRegistryValue("LicenseAgree", Now)
            Dim blnAgreed As Boolean = False
            ' With the value set, nothing is printed and the call returns True.
            Assert.Equal("", Captured(Sub() blnAgreed = LicensingAgree(True)))
            Assert.True(blnAgreed)
        Finally
            SetRegistryValue("LicenseAgree", objBefore)
        End Try
    End Sub

End Class

''' <summary>
''' IniHelper's reading, writing and high-bit flipping, on a settings file written in a temporary
''' folder.
''' </summary>
Public NotInheritable Class IniHelperTests

    ''' <summary>
    ''' Each call makes its own temporary folder, so tests never share a file. The file has a value
    ''' with surrounding spaces, a blank line, and SrvCode only in [Other].
    ''' </summary>
    Private Shared Function NewSettingsFile() As String
        Dim path As String = System.IO.Path.Combine(System.IO.Directory.CreateTempSubdirectory().FullName, "Settings.ini")
        System.IO.File.WriteAllText(path, "[Partner]" & vbLf & "BaseUrl = http://localhost:5080 " & vbLf & vbLf & "[Other]" & vbLf & "SrvCode=X" & vbLf)
        Return path
    End Function

    <Fact>
    Public Sub ReadsAValueAndTheDefaultForAMissingKey()
        Dim path As String = NewSettingsFile()
        ' Section and key match ignoring case, and the value comes back trimmed. SrvCode lives
        ' only in [Other], so reading it from [Partner] gives the default.
        Assert.Equal("http://localhost:5080", IniHelper.ReadIniValue(path, "partner", "BASEURL", "none"))
        Assert.Equal("none", IniHelper.ReadIniValue(path, "Partner", "SrvCode", "none"))
    End Sub

    <Fact>
    Public Sub WritesANewKeyAndReplacesOne()
        Dim path As String = NewSettingsFile()
        Assert.True(IniHelper.WriteIniValue(path, "Partner", "SrvCode", "DEMO"))
        Assert.True(IniHelper.WriteIniValue(path, "Partner", "BaseUrl", "http://localhost:6000"))
        Assert.Equal("DEMO", IniHelper.ReadIniValue(path, "Partner", "SrvCode", ""))
        Assert.Equal("http://localhost:6000", IniHelper.ReadIniValue(path, "Partner", "BaseUrl", ""))
        ' The writes to [Partner] left the same key in [Other] unchanged.
        Assert.Equal("X", IniHelper.ReadIniValue(path, "Other", "SrvCode", ""))
    End Sub

    <Fact>
    Public Sub TogglesTheHighBitAndBack()
        ' The first call registers the code page that Chr of codes from 128 up needs.
        Dim toggled As String = IniHelper.ToggleHighBitChars("A")
        ' "A" is 65, and 65 + 128 = 193. Toggling again gives 65 back, and 128 goes to 0, so the
        ' assertions show bit 7 being flipped.
        Assert.Equal(Chr(193), toggled)
        Assert.Equal("A", IniHelper.ToggleHighBitChars(toggled))
        Assert.Equal(Chr(0), IniHelper.ToggleHighBitChars(Chr(128)))
    End Sub
End Class

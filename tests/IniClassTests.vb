Imports fensaVia

''' <summary>
''' Checks IniClass round trips in a fresh temp file: a second write whose section and key differ
''' only in letter case replaces the first value, and a sibling key survives. A missing key reads as
''' an empty string, and writing into a folder that does not exist returns False.
''' </summary>
Public Class IniClassTests
    <Fact>
    Public Sub SetThenGet_ReplacesKeyAndKeepsOthers()
        Dim strFile As String = Path.Combine(NewTempFolder(), "ConfigServer.ini")

        Assert.True(IniClass.SetIniSectionKey("Setting", "FixRedCross", "true", strFile))
        Assert.True(IniClass.SetIniSectionKey("Setting", "Other", "1", strFile))
        Assert.True(IniClass.SetIniSectionKey("SETTING", "fixredcross", "false", strFile))

        Assert.Equal("false", IniClass.GetIniSectionKey("setting", "FIXREDCROSS", strFile))
        Assert.Equal("1", IniClass.GetIniSectionKey("Setting", "Other", strFile))
        Assert.Equal("", IniClass.GetIniSectionKey("Setting", "Missing", strFile))
    End Sub

    <Fact>
    Public Sub Set_MissingFolder_ReturnsFalse()
        Dim strFile As String = Path.Combine(NewTempFolder(), "missing", "ConfigServer.ini")

        Assert.False(IniClass.SetIniSectionKey("Setting", "FixRedCross", "false", strFile))
    End Sub
End Class

''' <summary>
''' Runs fensaVia.exe under Mono in a private app folder and checks its effects through files. With
''' no argument, it writes a RUNASADMIN compatibility layer for quameVik.exe into the registry,
''' which Mono keeps as values.xml under HOME, and /clear removes it again. For /repair, the log
''' shows that FixRedCross was read from ConfigServer.ini and whether the run went on to check for a
''' patch.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' The path is relative to the app folder, because RunFensaVia points HOME at its home
    ''' subfolder.
    ''' </summary>
    Private Const LayersKey As String = "home/.mono/registry/CurrentUser/software/microsoft/windows nt/currentversion/appcompatflags/layers"

    ' 事先建好注册表项（Mono把HKCU放在$HOME/.mono/registry）
    Private Function MakeLayersKey(ByVal strAppFolder As String) As String
        Dim strKey As String = Path.Combine(strAppFolder, LayersKey)
        Directory.CreateDirectory(strKey)
        Return Path.Combine(strKey, "values.xml")
    End Function

    Private Function ReadLog(ByVal strAppFolder As String) As String
        ' This is where Folder.LogFolder resolves for the child process, with XDG_CONFIG_HOME at
        ' home/.config and AppType quameVik.
        Return File.ReadAllText(Path.Combine(strAppFolder, "home/.config/quameVik/Log/Log.txt"))
    End Function

    <Fact>
    Public Sub NoArgument_SetsRunAsAdmin()
        Dim strApp As String = NewAppFolder()
        Dim strValues As String = MakeLayersKey(strApp)

        Assert.Equal(0, RunFensaVia(strApp, ""))

        Dim strXml As String = File.ReadAllText(strValues)
        Assert.Contains("name=""" & Path.Combine(strApp, "quameVik.exe") & """", strXml)
        Assert.Contains(">RUNASADMIN<", strXml)
        ' A plain run is expected to leave no log file at all.
        Assert.False(File.Exists(Path.Combine(strApp, "home/.config/quameVik/Log/Log.txt")))
    End Sub

    <Fact>
    Public Sub Clear_DeletesRunAsAdmin()
        Dim strApp As String = NewAppFolder()
        Dim strValues As String = MakeLayersKey(strApp)
        RunFensaVia(strApp, "")
        Assert.Contains("RUNASADMIN", File.ReadAllText(strValues))

        Assert.Equal(0, RunFensaVia(strApp, "/clear"))

        Assert.DoesNotContain("RUNASADMIN", File.ReadAllText(strValues))
    End Sub

    ' 只有false（不分大小写）时在开关处返回，否则继续检查补丁（Mono下没有WMI）
    <Theory>
    <InlineData("FaLsE", False)>
    <InlineData("0", True)>
    <InlineData(Nothing, True)>
    Public Sub Repair_GatesOnFixRedCross(ByVal strValue As String, ByVal bChecksPatch As Boolean)
        Dim strApp As String = NewAppFolder()
        ' Nothing means no ini file is written, so the key is absent.
        If strValue IsNot Nothing Then
            Directory.CreateDirectory(Path.Combine(strApp, "home/.config/quameVik"))
            ' This is the path Folder.ConfigServerIniFile resolves to inside the child process.
            File.WriteAllText(Path.Combine(strApp, "home/.config/quameVik/ConfigServer.ini"), "[Setting]" & vbCrLf & "FixRedCross=" & strValue & vbCrLf)
        End If

        Assert.Equal(0, RunFensaVia(strApp, "/repair"))

        Dim strLog As String = ReadLog(strApp)
        Assert.Contains("FixRedCross", strLog)
        Assert.Equal(bChecksPatch, strLog.Contains("CheckPatchExist System.NotImplementedException"))
    End Sub
End Class

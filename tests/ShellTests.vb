Public Class ShellTests

    <Fact>
    Public Sub ShellStartsProgramsInTheirFolder()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        p.Type("SH /usr/bin/touch sh.txt >" & d)
        p.Type("SUDO /usr/bin/touch sudo.txt >" & d)
        Assert.Contains("ShellExecuteA(OPEN, /usr/bin/touch, , " & d & "\)", p.Reports("SH /usr/bin/touch >" & d))
        Assert.Contains("ShellExecuteA(RUNAS, /usr/bin/touch, , " & d & "\)", p.Reports("SUDO /usr/bin/touch >" & d))
        p.Type("CD " & d)
        Assert.Equal(p.Msg("ELSE_ERR"), p.Type("touch normal.txt"))
        p.Type("/D")
        p.Type("touch direct.txt")
        Assert.Contains("ShellExecuteEx(properties, " & d & "/sh.txt)", p.Reports("PROPERTY " & d & "/sh.txt"))
        Threading.Thread.Sleep(500)
        Assert.True(File.Exists(d & "/sh.txt") And File.Exists(d & "/sudo.txt") And File.Exists(d & "/direct.txt"))
        Assert.False(File.Exists(d & "/normal.txt"))
    End Sub

    <Fact>
    Public Sub ExitSavesPositionAndHistoryAndRunsEndexecUnlessNo()
        Dim ini() As String = {Running.Started, "[BAT]", "ENDEXEC=""ECHO end.txt bye"""}
        Dim p As Running = Running.Start(ini)
        Dim d As String = p.Folder
        p.Type("CD " & d)
        p.Type("VER")
        p.Type(".")
        Assert.True(p.Ended())
        Assert.Equal("VER", p.Ini("SYSTEM", "HIS2"))
        Assert.NotEqual("", p.Ini("SYSTEM", "WW"))
        Assert.Equal({"bye"}, File.ReadAllLines(d & "/end.txt"))
        p = Running.Start(d, {})
        p.Type("CD " & d)
        p.Type("CLS")
        p.Type("EXIT NO")
        Assert.True(p.Ended())
        Assert.Equal("VER", p.Ini("SYSTEM", "HIS2"))
        Assert.Equal({"bye"}, File.ReadAllLines(d & "/end.txt"))
        p = Running.Start(d, {})
        p.Type("CD " & d)
        p.Type("CLS")
        p.Type("SMALL")
        p.Window.Close()
        Assert.True(p.Ended())
        Assert.Equal("SMALL", p.Ini("SYSTEM", "HIS2"))
        Assert.Equal({"bye", "bye"}, File.ReadAllLines(d & "/end.txt"))
    End Sub

    <Fact>
    Public Sub PowerCommandsReachTheirStandInsWithTheirFlags()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Contains("ExitWindowsEx(2, 0)", p.Reports("RESET"))
        Assert.Contains("ExitWindowsEx(12, 0)", p.Reports("SHUTDOWN FORCED"))
        Assert.Contains("ExitWindowsEx(0, 0)", p.Reports("LOGOFF"))
        Assert.Contains("ExitWindowsEx(8, 0)", p.Reports("EWE 8"))
        Assert.Contains("AdjustTokenPrivileges(1 privilege, attributes 2)", p.Reports("EWE FORCED"))
        Assert.Contains("SetSuspendState(0, 0, 0)", p.Reports("SUSPEND"))
        Assert.Equal(p.Msg("SYSTEM_SUSPEND"), p.Answer)
        Assert.Contains("SetSuspendState(1, 0, 0)", p.Reports("SUSPEND S4"))
        Assert.Equal(p.Msg("SYSTEM_HIBERNATE"), p.Answer)
    End Sub

    <Fact>
    Public Sub WallpaperAndScreenSaverReachTheirStandIns()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Contains("SystemParametersInfoA(20, 0, ""/tmp/a b.png"", 3)", p.Reports("KABE ""/tmp/a b.png"""))
        Assert.Equal(p.Msg("KABE_CHG", """/tmp/a b.png"""), p.Answer)
        Assert.Contains("SystemParametersInfoA(17, 1, 0, 3)", p.Reports("SS ON"))
        Assert.Contains("SystemParametersInfoA(17, 0, 0, 3)", p.Reports("SS OFF"))
        Assert.Equal(p.Msg("SS_OFF"), p.Answer)
    End Sub

End Class

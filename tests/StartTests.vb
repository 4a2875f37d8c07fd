<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub FirstStartWritesTheIniTellsSoAndAnswersSystemStart()
        ' Start with no argument expects a first run, in which a dialog appears and must be closed
        ' before WaitStarted can finish, so the order of these three calls matters.
        Dim p As Running = Running.Start()
        Assert.NotNull(p.Dialog())
        p.CloseDialog()
        p.WaitStarted()
        Assert.Equal("1.0", p.Ini("SYSTEM", "Version"))
        Assert.True(File.Exists(Path.Combine(p.Folder, "M_SYSTEM.MSG")))
        Assert.Equal(p.Msg("SYSTEM_START", "netprirarenvb", "1.0"), p.Answer)
        Assert.Equal("netprirarenvb Ver1.0 [--]", p.Window.Text)
        Assert.True(p.Window.NotifyIcon1.Visible)
    End Sub

    <Fact>
    Public Sub EnteredCommandRunsAndHistoryRecallsIt()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Equal(p.Msg("ELSE_ERR"), p.Type("NOSUCHWORD"))
        ' Running a command empties the command box, yet the Up key still brings back the last
        ' entry typed.
        Assert.Equal("", p.CommandBox)
        p.Key(Windows.Forms.Keys.Up)
        Assert.Equal("NOSUCHWORD", p.CommandBox)
    End Sub

    <Fact>
    Public Sub WindowCommandsShowHideAndAnswer()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Equal("hello", p.Type("ANS hello"))
        Assert.Equal("", p.Type("CLS"))
        Assert.Equal("netprirarenvb Version 1.0  DORNENIA-soft priraren", p.Type("VER"))
        p.Type("HIDE")
        Assert.False(p.Window.Visible)
        p.Type("SHOW")
        Assert.True(p.Window.Visible)
        p.Type("SMALL")
        Assert.Equal(Windows.Forms.FormWindowState.Minimized, p.Window.WindowState)
        ' MBOX opens a dialog whose caption, here "title", is returned; it is closed before the
        ' next Type call.
        Assert.Equal("title", p.TypeToDialog("MBOX text title"))
        p.CloseDialog()
        ' WRITE answers with SYSTEM_XYW and stores a non-empty PX value under SYSTEM in the ini.
        Assert.Equal(p.Msg("SYSTEM_XYW"), p.Type("WRITE"))
        Assert.NotEqual("", p.Ini("SYSTEM", "PX"))
    End Sub

End Class

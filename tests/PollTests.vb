Public Class PollTests

    <Fact>
    Public Sub FunctionKeyWithItsModifiersRunsItsCommand()
        Dim p As Running = Running.Start(Running.Started)
        Dim f As String = p.Folder & "/f5.txt"
        Assert.Equal(p.Msg("SET_F01-15", "ECHO " & f & " pressed", "F05"), p.Type("SET F05 ECHO " & f & " pressed"))
        Running.Press("F5")
        Assert.False(File.Exists(f))
        Running.Press("ctrl+alt+F5")
        Assert.Equal({"pressed"}, File.ReadAllLines(f))
        p.Type("SET FPU 1")
        Running.Press("shift+F5")
        Assert.Equal(2, File.ReadAllLines(f).Length)
        Assert.Equal(p.Msg("SET_F01-15-VIEW", "", "F05", "ECHO " & f & " pressed"), p.Type("SET F05 /?"))
        Assert.Equal(p.Msg("SET_F01-15-DEL", "", "F05"), p.Type("SET F05"))
    End Sub

    <Fact>
    Public Sub CopiedCommandRunsOnceWhileClipFlagIsOn()
        Dim p As Running = Running.Start(Running.Started)
        Dim f As String = p.Folder & "/clip.txt"
        p.Copy("MSCMD:ECHO " & f & " off")
        Threading.Thread.Sleep(500)
        Assert.False(File.Exists(f))
        p.Type("SET CLIPFLG ON")
        Threading.Thread.Sleep(500)
        Assert.EndsWith("[-C]", p.Window.Text)
        Assert.Equal({"off"}, File.ReadAllLines(f))
        Assert.Equal("", p.Clip() & "")
        p.Copy("other:text")
        Threading.Thread.Sleep(500)
        Assert.Equal("other:text", p.Clip())
        Assert.Equal("1", p.Ini("SET", "CLIPFLG"))
        Assert.Equal(p.Msg("SET_CLIPFLG-OFF"), p.Type("SET CLIPFLG OFF"))
    End Sub

    <Fact>
    Public Sub TimerRunsItsCommandAtItsMinuteAndTimer1Once()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        If Now.Second > 50 Then Threading.Thread.Sleep((61 - Now.Second) * 1000)
        Dim hm As String = Format(Now, "HH:mm")
        Dim minute As String = CStr(Now.Hour * 60 + Now.Minute)
        Assert.Equal(p.Msg("SET_TIMER-ADD", hm, "ECHO " & d & "/daily.txt x"), p.Type("SET TIMER " & hm & " ECHO " & d & "/daily.txt x"))
        ' A TIMER1 at another minute of the same six leaves the daily timer daily.
        p.Type("SET TIMER1 " & Format(Now.AddMinutes(If(Now.Minute Mod 6 = 5, -5, 1)), "HH:mm") & " ANS y")
        p.Type(".")
        p.Ended()
        ' The next start checks the minute at its first tick.
        p = Running.Start(d, {})
        Assert.True(File.Exists(d & "/daily.txt"))
        Assert.Equal("ECHO " & d & "/daily.txt x", p.Ini("TIMER", minute))
        p.Type("SET TIMER1 " & hm & " ECHO " & d & "/once.txt x")
        p.Type(".")
        p.Ended()
        p = Running.Start(d, {})
        Assert.True(File.Exists(d & "/once.txt"))
        Assert.Equal("", p.Ini("TIMER", minute))
    End Sub

    <Fact>
    Public Sub TimerErrorsAndClearing()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Equal(p.Msg("SET_TIMER-ERR"), p.Type("SET TIMER 24:00 ANS x"))
        Assert.Equal(p.Msg("SET_TIMER-ERR"), p.Type("SET TIMER 9:00 ANS x"))
        p.Type("SET TIMER 09:00 ANS x")
        Assert.Equal("ANS x", p.Ini("TIMER", "540"))
        Assert.Equal(p.Msg("SET_TIMER-DEL", "09:00"), p.Type("SET TIMER 09:00"))
        Assert.Equal("", p.Ini("TIMER", "540"))
    End Sub

    <Fact>
    Public Sub HotKeyBringsTheWindowForward()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Contains("RegisterHotKey(id 0x3e8, modifiers 2, key 65)", p.Reports("SET ACTIVEKEY 2 65"))
        Assert.Equal("65", p.Ini("SET", "ACTIVEKEY"))
        p.Type("HIDE")
        Assert.False(p.Window.Visible)
        p.HotKey()
        Assert.True(p.Window.Visible)
        Assert.Contains("UnregisterHotKey(id 0x3e8)", p.Reports("SET ACTIVEKEY 0 0"))
        Assert.Equal(p.Msg("ACTIVEKEY_DEL"), p.Answer)
    End Sub

    <Fact>
    Public Sub DroppedFilePastesItsPathAndSeveralFillTheList()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        p.Drop({d & "/a b.txt"})
        Assert.Equal("""" & d & "/a b.txt""", p.CommandBox)
        p.Drop({d & "/1", d & "/2"})
        Assert.Equal(p.Msg("TEXTLIST_DD"), p.Answer)
        p.Type("ECHO " & d & "/list.txt {}")
        Assert.Equal({d & "/1", d & "/2"}, File.ReadAllLines(d & "/list.txt"))
    End Sub

End Class

''' <summary>
''' Runs the command interpreter end to end. Each test starts a fresh Running instance from INI
''' lines and types commands into it. It then compares each answer with the text p.Msg builds from a
''' message key and its fields, or checks the files and INI values left behind. The tests cover
''' aliases and batch files, SET slots and $ expansion, CALCRPN, and the text list that {} expands.
''' </summary>
Public Class CommandTests

    <Fact>
    Public Sub AliasesAndBatchesRun()
        ' AUTOEXEC in [BAT] runs at start-up, and its relative auto.txt lands in the current
        ' folder.
        Dim ini() As String = {Running.Started, "[BAT]", "AUTOEXEC=""ECHO auto.txt started"""}
        Dim p As Running = Running.Start(ini)
        Dim d As String = p.Folder
        Assert.Equal({"started"}, File.ReadAllLines("auto.txt"))
        File.Delete("auto.txt")
        ' The BAT_ADD answer shows the alias name stored upper-cased.
        Assert.Equal(p.Msg("BAT_ADD", "NOTE", "ECHO " & d & "/note.txt"), p.Type("ALIAS note ECHO " & d & "/note.txt"))
        p.Type("note first words")
        Assert.Equal(p.Msg("BAT_VIEW", "note", "ECHO " & d & "/note.txt"), p.Type("ALIAS /? note"))
        ' ALIAS with only a name deletes that alias, so typing the name afterwards is an unknown
        ' command.
        Assert.Equal(p.Msg("BAT_DEL", "NOTE"), p.Type("ALIAS note"))
        Assert.Equal(p.Msg("ELSE_ERR"), p.Type("note again"))
        ' Lines starting with ";" and REM lines are skipped, ":jump" is a label, and $L expands to
        ' the argument given after the batch name.
        File.WriteAllLines(d & "/run.bat", {"; a batch", "ECHO out.txt $L", "IF $L == go GOTO jump", "ECHO out.txt not jumped", ":jump", "IF $L != go ECHO out.txt differs", "REM done", "WAIT 0.1", "ECHO out.txt end"})
        p.Type("LBAT " & d & "/run.bat go")
        ' With "go", the jump skips "not jumped", and the != test is false.
        Assert.Equal({"go", "end"}, File.ReadAllLines(d & "/out.txt"))
        File.Delete(d & "/out.txt")
        p.Type("LBAT " & d & "/run.bat stay")
        ' With "stay", nothing jumps, so every ECHO runs and writes four lines.
        Assert.Equal({"stay", "not jumped", "differs", "end"}, File.ReadAllLines(d & "/out.txt"))
        ' Named by a path from the current folder, it still finds its label after the jump.
        Directory.CreateDirectory(d & "/sub")
        File.Move(d & "/run.bat", d & "/sub/run.bat")
        p.Type("CD " & d)
        p.Type("LBAT sub/run.bat go")
        ' The current folder is d, yet out.txt lands in sub beside the batch file.
        Assert.Equal({"go", "end"}, File.ReadAllLines(d & "/sub/out.txt"))
        ' Aliases whose names overflow the list's buffer: the ones read still run.
        p = Running.Start({Running.Started, "[BAT]", "FIRST=""ECHO " & d & "/first.txt 1"""}.Concat(Enumerable.Range(100, 300).Select(Function(i) "ALIAS" & i & "=VER")).ToArray)
        ' FIRST is the first key of the section, so it is among the aliases read.
        p.Type("FIRST")
        Assert.Equal({"1"}, File.ReadAllLines(d & "/first.txt"))
    End Sub

    <Fact>
    Public Sub BatchErrorsAnswerTheirMessages()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        Assert.Equal(p.Msg("BAT_ERR", "none"), p.Type("ALIAS /? none"))
        Assert.Equal(p.Msg("LBAT_ERR", d & "/none.bat"), p.Type("LBAT " & d & "/none.bat"))
        File.WriteAllLines(d & "/loop.bat", {":top", "ECHO loop.txt x", "GOTO top", "ECHO loop.txt $@"})
        ' Only 3 jumps are allowed, so ECHO runs four times and the fourth GOTO is refused. The
        ' last line then writes that GOTO_LOOP answer through $@.
        p.Type("SET GOTO 3")
        p.Type("LBAT " & d & "/loop.bat")
        Assert.Equal({"x", "x", "x", "x", p.Msg("GOTO_LOOP", "3")}, File.ReadAllLines(d & "/loop.txt"))
    End Sub

    <Fact>
    Public Sub SettingsAndExpansionFillTheCommand()
        Dim p As Running = Running.Start(Running.Started)
        ' Slots 0 to 9 hold the text that $0 to $9 expand to.
        Assert.Equal(p.Msg("SET_0-9", "zero", "0"), p.Type("SET 0 zero"))
        p.Type("SET 9 nine")
        ' $N becomes CR LF.
        Assert.Equal("a" & vbCrLf & "b", p.Type("ANS a$Nb"))
        ' $$ becomes a single $.
        Assert.Equal("[zero][nine]$", p.Type("ANS [$0][$9]$$"))
        ' SET with a slot but no text deletes the slot and empties its INI entry.
        Assert.Equal(p.Msg("SET_0-9-DEL", "", "9"), p.Type("SET 9"))
        Assert.Equal("", p.Ini("SET", "9"))
        ' $A is the program folder without a trailing slash, $C is the current folder, and $Y, $M
        ' and $D are today's date.
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "," & Directory.GetCurrentDirectory() & "," & Format(Now, "yyyy/MM/dd"), p.Type("ANS $A,$C,$Y/$M/$D"))
        p.Type("SET RND 1")
        p.Type("SET FIG 3")
        ' FIG 3 pads the $R value to three digits.
        Assert.Equal("001", p.Type("ANS $R"))
        p.Type("SET CLIP pasted")
        Assert.Equal("pasted", p.Type("ANS $V"))
        ' Here $@ repeats the previous answer, and %NAME% expands an environment variable.
        Assert.Equal("pasted," & Environment.GetEnvironmentVariable("HOME"), p.Type("ANS $@,%HOME%"))
        Assert.Matches("^[0-9]", p.Type("ANS $T"))
        p.Type("SET POSTYPE 1")
        p.Window.Left = 100
        p.Type("WRITE")
        ' With POSTYPE 1, WRITE stores the horizontal centre: Left 100 plus half the width.
        Assert.Equal(CStr(100 + p.Window.Width \ 2), p.Ini("SYSTEM", "PX"))
        p.Type("SET TOPMOST ON")
        Assert.True(p.Window.TopMost)
        p.Type("SET MOVE OFF")
        Assert.Equal("0", p.Ini("SET", "MOVE"))
        p.Type("/D")
        Assert.EndsWith("[D-]", p.Window.Text)
        p.Type("/N")
        ' The edit made on disk takes effect only after .R reloads the INI.
        IniFile.Wini("SET", "0", "edited", p.Folder & "/M_SYSTEM.INI")
        Assert.Equal(p.Msg("SYSTEM_INILOAD"), p.Type(".R"))
        Assert.Equal("edited", p.Type("ANS $0"))
    End Sub

    <Fact>
    Public Sub SetErrorsAnswerTheirMessages()
        Dim p As Running = Running.Start(Running.Started)
        ' Unknown keys are reported upper-cased, and an unknown key with no value gives SET_ERR2.
        Assert.Equal(p.Msg("SET_ERR1", "FOO"), p.Type("SET foo bar"))
        Assert.Equal(p.Msg("SET_ERR2"), p.Type("SET foo"))
        Assert.Equal(p.Msg("SET_ERR1", "F1"), p.Type("SET F1 ANS z"))
        Assert.Equal(p.Msg("SET_ERR2"), p.Type("SET 10"))
        Assert.Equal(p.Msg("SET_F01-15-NONE", "", "F06"), p.Type("SET F06 /?"))
    End Sub

    <Fact>
    Public Sub CalcRpnSetsTheResultSlot()
        Dim p As Running = Running.Start(Running.Started)
        ' Slot 4 receives (8 − 2) ^ 3 = 216.
        Assert.Equal(p.Msg("CALCRPN_DONE", "4"), p.Type("CALCRPN 4 8 2 - 3 ^"))
        Assert.Equal("216", p.Type("ANS $4"))
        p.Type("SET FIG 5")
        p.Type("CALCRPN 5 7 2 /")
        ' 7 / 2 = 3.5, which FIG 5 pads to five characters.
        Assert.Equal("003.5", p.Type("ANS $5"))
    End Sub

    <Fact>
    Public Sub CalcRpnErrorsAnswerTheirMessages()
        Dim p As Running = Running.Start(Running.Started)
        ' Too few operands, leftover operands, no expression and an unknown token each have their
        ' own message.
        Assert.Equal(p.Msg("CALCRPN_ERR1"), p.Type("CALCRPN 4 1 +"))
        Assert.Equal(p.Msg("CALCRPN_ERR2"), p.Type("CALCRPN 4 1 2"))
        Assert.Equal(p.Msg("CALCRPN_ERR3"), p.Type("CALCRPN 4"))
        Assert.Equal(p.Msg("CALCRPN_ERR4"), p.Type("CALCRPN 4 1 x"))
        p.Type("CALCRPN 4 2 3 +")
        ' A valid run after the errors still fills the slot: 2 + 3 = 5.
        Assert.Equal("5", p.Type("ANS $4"))
    End Sub

    <Fact>
    Public Sub TextListRunsACommandForEachItem()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        ' The quotes are stripped. PATH_DF gives the folder and the name without extension, PATH_D
        ' gives the folder, and PATH_FE gives the name with extension, each read back through $X.
        Assert.Equal(p.Msg("CONVTEXT_OK"), p.Type("CONVTEXT PATH_DF """ & d & "/ab.txt"""))
        Assert.Equal(d & "/ab", p.Type("ANS $X"))
        p.Type("CONVTEXT PATH_D " & d & "/a.txt")
        Assert.Equal(d, p.Type("ANS $X"))
        p.Type("CONVTEXT PATH_FE " & d & "/a.txt")
        Assert.Equal("a.txt", p.Type("ANS $X"))
        File.WriteAllText(d & "/1.log", "")
        File.WriteAllText(d & "/2.log", "")
        p.Type("TEXTLIST ADD one")
        ' FILESEARCH adds the full path of each match, joined with a backslash.
        p.Type("TEXTLIST FILESEARCH " & d & "/*.log")
        p.Type("ECHO " & d & "/list.txt {}")
        ' The lines are sorted before comparing, because ECHO with {} runs once per list item and
        ' their order is not checked.
        Assert.Equal({d & "\1.log", d & "\2.log", "one"}, File.ReadAllLines(d & "/list.txt").OrderBy(Function(s) s))
        Assert.Equal(p.Msg("TEXTLIST_CLEAR"), p.Type("TEXTLIST CLEAR"))
        p.Type("ECHO " & d & "/list.txt {}")
        ' After CLEAR, {} yields no items, so nothing is appended.
        Assert.Equal(3, File.ReadAllLines(d & "/list.txt").Length)
    End Sub

    <Fact>
    Public Sub TextListErrorsAnswerTheirMessages()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Equal(p.Msg("CONVTEXT_MODEERR"), p.Type("CONVTEXT PATH_X a"))
        Assert.Equal(p.Msg("CONVTEXT_TXTERR"), p.Type("CONVTEXT PATH_D"))
        Assert.Equal(p.Msg("TEXTLIST_ADDERR"), p.Type("TEXTLIST ADD"))
        Assert.Equal(p.Msg("TEXTLIST_FSERR"), p.Type("TEXTLIST FILESEARCH"))
        Assert.Equal(p.Msg("TEXTLIST_CMDERR"), p.Type("TEXTLIST FOO"))
        p.Type("TEXTLIST ADD x")
        p.Type("ALIAS inner ANS {}")
        ' An alias that uses {}, run from a line that also uses {}, is refused.
        Assert.Equal(p.Msg("TEXTLIST_DUPLI"), p.Type("inner {}"))
    End Sub

End Class

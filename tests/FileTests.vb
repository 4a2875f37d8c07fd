''' <summary>
''' Checks file commands through their answers and the files they leave behind. It covers copying,
''' moving, renaming and deleting, MD and CD, ECHO appending lines, CONV's byte-wise XOR, SEARCH and
''' WHICH, and INI reads stored into a slot. The second test checks the error answer of each
''' command.
''' </summary>
Public Class FileTests

    <Fact>
    Public Sub FileCommandsWorkOnTheFiles()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        File.WriteAllText(d & "/a.txt", "Hello")
        Assert.Equal(p.Msg("SHFO_0"), p.Type("COPY " & d & "/a.txt " & d & "/b.txt"))
        p.Type("MOVE " & d & "/b.txt " & d & "/c.txt")
        p.Type("RENAME " & d & "/c.txt " & d & "/e.txt")
        Assert.Equal("Hello", File.ReadAllText(d & "/e.txt"))
        Assert.False(File.Exists(d & "/b.txt") Or File.Exists(d & "/c.txt"))
        p.Type("DEL " & d & "/e.txt")
        ' The file is still removed when the extra 16 is given.
        p.Type("DEL " & d & "/a.txt 16")
        Assert.False(File.Exists(d & "/e.txt") Or File.Exists(d & "/a.txt"))
        p.Type("MD " & d & "/sub")
        p.Type("CD " & d & "/sub")
        Assert.Equal(d & "/sub", p.Type("CD"))
        ' Relative names resolve against the folder set by CD.
        Assert.Equal(p.Msg("ECHO_ADD", "x.txt", "A line"), p.Type("ECHO x.txt A line"))
        p.Type("ECHO x.txt next")
        Assert.Equal({"A line", "next"}, File.ReadAllLines(d & "/sub/x.txt"))
        Assert.Equal(p.Msg("CONV_DONE"), p.Type("CONV 32 x.txt y.txt"))
        ' Each output byte is the matching input byte XOR 32.
        Assert.Equal(File.ReadAllBytes(d & "/sub/x.txt").Select(Function(b) b Xor CByte(32)), File.ReadAllBytes(d & "/sub/y.txt"))
        Assert.Equal(d & "/sub\y.txt", p.Type("SEARCH " & d & "/sub/y.txt"))
        Assert.Equal("/bin/sh", p.Type("WHICH sh").Replace("/usr/bin/", "/bin/"))
        Assert.Equal(p.Msg("INI_W-OK", "z.ini", "SEC", "KEY", "v"), p.Type("INI W z.ini SEC KEY v"))
        ' The value read is also stored in slot 3.
        Assert.Equal(p.Msg("INI_R-OK", "z.ini", "SEC", "KEY", "v", "3"), p.Type("INI R z.ini SEC KEY 3"))
        Assert.Equal("v", p.Type("ANS $3"))
    End Sub

    <Fact>
    Public Sub FileCommandsAnswerTheirErrors()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        Assert.Equal(p.Msg("SHFO_NOOPT"), p.Type("COPY"))
        ' A missing source answers SHFO_ERR with code 2.
        Assert.Equal(p.Msg("SHFO_ERR", "2"), p.Type("COPY " & d & "/none " & d & "/b"))
        Assert.Equal(p.Msg("ECHO_ERR"), p.Type("ECHO"))
        Assert.Equal(p.Msg("CONV_ERR2"), p.Type("CONV 1 a"))
        File.WriteAllText(d & "/a", "x")
        ' A key of 256, or one that is not a number, is rejected before any output file is
        ' written.
        Assert.Equal(p.Msg("CONV_ERR1"), p.Type("CONV 256 " & d & "/a " & d & "/b"))
        Assert.Equal(p.Msg("CONV_ERR1"), p.Type("CONV key " & d & "/a " & d & "/b"))
        Assert.Equal(p.Msg("CONV_ERR2"), p.Type("CONV 1 " & d & "/none " & d & "/b"))
        Assert.False(File.Exists(d & "/b"))
        Assert.Equal(p.Msg("SEARCH_ERR", "nosuchprogram"), p.Type("WHICH nosuchprogram"))
        Assert.Equal(p.Msg("INI_ERR"), p.Type("INI X z.ini SEC KEY"))
        Assert.Equal(p.Msg("INI_ERR"), p.Type("INI R z.ini SEC KEY slot"))
    End Sub

End Class

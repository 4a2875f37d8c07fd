Public Class SkinTests

    ''' <summary>
    ''' A skin file with two skins made for the test, and sections that name no file or a missing one.
    ''' </summary>
    Private Shared Function Skinned() As Running
        Dim d As String = Path.Combine(Path.GetTempPath(), "skin" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        Using b As New Bitmap(160, 120)
            b.Save(d & "/blue.png", Imaging.ImageFormat.Png)
        End Using
        Using b As New Bitmap(200, 150)
            b.Save(d & "/red.png", Imaging.ImageFormat.Png)
        End Using
        File.WriteAllLines(d & "/M_SYSTEM.SKN", {"[blue]", "FileName=blue.png", "FRX=150", "FRY=20", "FLX=10", "FLY=20", "IY=90", "IW=120",
                                               "[red]", "FileName=red.png", "IY=100", "IW=80", "[noname]", "IY=1", "[nofile]", "FileName=none.png"})
        Return Running.Start(d, {Running.Started, "SKIN=blue", "PX=100", "PY=100"})
    End Function

    <Fact>
    Public Sub SkinnedWindowShowsAnswersInTheBalloonBesideIt()
        Dim p As Running = Skinned()
        Dim w As Form1_2 = CType(p.Window, Form1_2)
        Assert.Equal(160, w.picWidth)
        Assert.Equal(New Rectangle(20, 90, 120, w.TextBox1.Height), w.TextBox1.Bounds)
        Assert.False(w.TextBox2.Visible)
        p.Type("VER")
        Assert.True(p.Balloon.Visible)
        Assert.Contains("Version 1.0", p.BalloonText)
        Assert.Equal(w.Left + (w.Width - 160) \ 2 + 150, p.Balloon.Left)
        Threading.Thread.Sleep(3500)
        Assert.False(p.Balloon.Visible)
        w.Left = Windows.Forms.Screen.PrimaryScreen.Bounds.Width - w.Width
        p.Type("ANS left 9")
        Assert.Equal(w.Left + (w.Width - 160) \ 2 + 10 - p.Balloon.Width, p.Balloon.Left)
        w.Top += 50
        Threading.Thread.Sleep(300)
        Assert.Equal(w.Top + 20 - 34, p.Balloon.Top)
        p.DoubleClickBalloon()
        Assert.False(p.Balloon.Visible)
        p.Type("ANS stays 0")
        Threading.Thread.Sleep(1500)
        Assert.True(p.Balloon.Visible)
        p.Type("ANS own||red")
        Assert.Equal(200, w.picWidth)
        p.Type("CLS")
        p.Type("VER")
        Assert.Equal(160, w.picWidth)
        p.Type("SKIN red")
        Assert.Equal(New Rectangle(60, 100, 80, w.TextBox1.Height), w.TextBox1.Bounds)
        ' The balloon moved with the new skin and showed again; the command box keeps the keyboard.
        Threading.Thread.Sleep(300)
        Assert.True(w.ContainsFocus)
        p.Type("VER")
        Assert.Equal(200, w.picWidth)
        p.Type("SET SKIN red")
        Assert.Equal(p.Msg("SET_SKIN-ON", "red"), p.BalloonText)
        Assert.Equal("red", p.Ini("SYSTEM", "SKIN"))
    End Sub

    <Fact>
    Public Sub SkinErrorsAnswerTheirMessages()
        Dim p As Running = Skinned()
        p.Type("SKIN noname")
        Assert.Equal(p.Msg("SKIN_NOSKINNAME", "noname"), p.BalloonText)
        p.Type("SKIN nofile")
        Assert.Equal(p.Msg("SKIN_NOSKINFILE", "nofile", "none.png"), p.BalloonText)
        Assert.Equal(160, CType(p.Window, Form1_2).picWidth)
        Dim t As Running = Running.Start(Running.Started)
        Assert.Equal(t.Msg("SKIN_NOSKINMODE"), t.Type("SKIN blue"))
    End Sub

End Class

''' <summary>
''' Checks that sound, MCI, CD audio and LHA commands reach the system calls behind them. It reads
''' the PlaySoundA calls the run reports and the MCI answers, plays, stops and repeats a CD track,
''' and lists and extracts an archive. It also checks the answer given when UNLHA32.DLL is absent.
''' </summary>
Public Class MediaTests

    <Fact>
    Public Sub SoundsAndMciReachTheirStandIns()
        Dim p As Running = Running.Start(Running.Started)
        Dim wav As String = p.Folder & "/s.wav"
        File.WriteAllBytes(wav, New Byte(43) {})
        p.Type("BEEP")
        Assert.Contains("PlaySoundA(" & wav & ", flags 9)", p.Reports("WAVEPLAY " & wav & " 9"))
        ' The text before the bar becomes the answer, and the file after it plays with flags 1.
        Assert.Contains("PlaySoundA(" & wav & ", flags 1)", p.Reports("ANS Done|" & wav))
        Assert.Equal("Done", p.Answer)
        Assert.Equal(p.Msg("MCI_OK", ""), p.Type("MCI open cdaudio alias cd"))
        Assert.Equal(p.Msg("MCI_OK", "8"), p.Type("MCI status cd number of tracks"))
        ' An MCI failure answers with the device's error text and its number.
        Assert.Equal(p.Msg("MCI_ERR", "No device is open under that name.", "263"), p.Type("MCI play nothing"))
    End Sub

    <Fact>
    Public Sub CdAudioPlaysStopsAndRepeatsATrack()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Equal(p.Msg("CDDA_OPEN"), p.Type("CDDA OPEN"))
        Assert.Equal(p.Msg("CDDA_PLAY"), p.Type("CDDA PLAY"))
        Assert.Equal(p.Msg("MCI_OK", "playing"), p.Type("MCI status cdda mode"))
        Assert.Equal(p.Msg("CDDA_STOP"), p.Type("CDDA STOP"))
        Assert.Equal(p.Msg("MCI_OK", "stopped"), p.Type("MCI status cdda mode"))
        Assert.Equal(p.Msg("CDDA_RP", "2"), p.Type("CDDA RP 2"))
        Threading.Thread.Sleep(4000)
        ' Track 2 ran out after 3 seconds and was played again from its start.
        Assert.Equal(p.Msg("MCI_OK", "playing"), p.Type("MCI status cdda mode"))
        Assert.Matches("MCI \[00:0[34]:..\]", p.Type("MCI status cdda position"))
        Assert.Equal(p.Msg("CDDA_CLOSE"), p.Type("CDDA CLOSE"))
        Assert.Equal(p.Msg("CDDA_ERR"), p.Type("CDDA"))
    End Sub

    <Fact>
    Public Sub LhaListsAndExtractsAnArchiveAndAnswersWhenUnlhaIsMissing()
        Dim p As Running = Running.Start(Running.Started)
        Dim lzh As String = Path.GetFullPath("../../../data/hello.lzh")
        Assert.Equal(p.Msg("LHA32_0"), p.Type("LHA l " & lzh))
        p.Type("LHA x " & lzh & " " & Running.Win(p.Folder) & "\")
        Assert.Equal("hello from lha" & vbLf, File.ReadAllText(p.Folder & "/hello.txt"))
        Assert.True(File.Exists(p.Folder & "/a/sub/b.txt"))
        p.Type("LHA e " & lzh & " " & Running.Win(p.Folder) & "\e\")
        Assert.True(File.Exists(p.Folder & "/e/b.txt"))
        ' A missing archive answers LHA32_ERR with 255.
        Assert.Equal(p.Msg("LHA32_ERR", "255"), p.Type("LHA x " & p.Folder & "/none.lzh"))
        File.Move("UNLHA32.DLL", "UNLHA32.OFF")
        Try
            Assert.Equal(p.Msg("LHA32_NONE"), p.Type("LHA l " & lzh))
        Finally
            ' Restored in Finally, so a failed assertion does not leave the DLL renamed for later
            ' tests.
            File.Move("UNLHA32.OFF", "UNLHA32.DLL")
        End Try
    End Sub

End Class

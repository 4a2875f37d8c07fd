Public Class PieceTests

    ''' <summary>
    ''' Points the device stand-in at a folder of the test's: its key file, LCD image and file system.
    ''' </summary>
    Private Shared Function Device() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "piece" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(d)
        File.WriteAllText(d & "/keys", "")
        Environment.SetEnvironmentVariable("PIECE_KEYS", d & "/keys")
        Environment.SetEnvironmentVariable("PIECE_LCD", d & "/lcd.pgm")
        Environment.SetEnvironmentVariable("PIECE_DIR", d & "/fs")
        Return d
    End Function

    Private Shared Sub Key(ByVal d As String, ByVal Code As Integer)
        File.AppendAllText(d & "/keys", "0x" & Hex(Code) & vbLf)
        Threading.Thread.Sleep(400)
    End Sub

    ''' <summary>
    ''' The first row of the LCD image that is dark from edge to edge: the top of the menu's cursor.
    ''' </summary>
    Private Shared Function CursorRow(ByVal d As String) As Integer
        Dim b() As Byte = File.ReadAllBytes(d & "/lcd.pgm")
        Dim pixels() As Byte = b.Skip(b.Length - 128 * 88).ToArray
        For y As Integer = 0 To 87
            If Enumerable.Range(0, 128).All(Function(x) pixels(y * 128 + x) = 0) Then Return y
        Next
        Return -1
    End Function

    <Fact>
    Public Sub DeviceMenuWalksHistoryAndAliasesAndRunsThem()
        Dim d As String = Device()
        Dim p As Running = Running.Start(d, {Running.Started, "[SET]", "PIECE=1", "[BAT]", "ONE=""ECHO " & d & "/one.txt 1""", "TWO=""ECHO " & d & "/two.txt 2""", "THREE=HIDE"})
        Threading.Thread.Sleep(300)
        Dim first As Integer = CursorRow(d)
        Assert.True(first > 0)
        Key(d, &H4)
        Assert.Equal(2 * first, CursorRow(d))
        Key(d, &H20)
        Key(d, &H4)
        Key(d, &H20)
        Assert.Equal({"2"}, File.ReadAllLines(d & "/two.txt"))
        Key(d, &H10)
        Key(d, &H8)
        Key(d, &H20)
        Key(d, &H20)
        Assert.Equal({"2", "2"}, File.ReadAllLines(d & "/two.txt"))
        Key(d, &H10)
        Key(d, &H4)
        Key(d, &H20)
        Key(d, &H4)
        Key(d, &H20)
        Assert.False(p.Window.Visible)
        Key(d, &H10)
        Key(d, &H4)
        Key(d, &H20)
        Assert.True(p.Ended())
        Assert.False(File.Exists(d & "/one.txt"))
    End Sub

    <Fact>
    Public Sub DeviceMenuSaysSoWhenNoAliasIsSet()
        Dim d As String = Device()
        Dim p As Running = Running.Start(d, {Running.Started, "[SET]", "PIECE=1"})
        Threading.Thread.Sleep(300)
        Dim menu() As Byte = File.ReadAllBytes(d & "/lcd.pgm")
        Key(d, &H4)
        Key(d, &H20)
        Dim err() As Byte = File.ReadAllBytes(d & "/lcd.pgm")
        Key(d, &H20)
        Assert.NotEqual(menu, err)
        Key(d, &H8)
        Assert.Equal(menu, File.ReadAllBytes(d & "/lcd.pgm"))
        p.Type("SET PIECE OFF")
        Assert.Equal("0", p.Ini("SET", "PIECE"))
        p.Type(".")
    End Sub

    <Fact>
    Public Sub LibraryPaintsWritesPlaysPortsKeysAndExits()
        Dim d As String = Device()
        Dim piece As New VBPiece
        Dim keys As New List(Of Integer)
        AddHandler piece.KeyPress, Sub(s, e) keys.Add(e.KeyCode)
        File.WriteAllText(d & "/note.txt", "for the device")
        Assert.Equal(0, piece.pceWriteFile(d & "/note.txt"))
        Assert.False(piece.isInit)
        Assert.Equal(0, piece.pceInit(0))
        Assert.True(piece.isInit)
        piece.pceLCD.FillRectangle(Drawing.Brushes.Black, 0, 10, 128, 1)
        piece.pcePaint()
        Assert.Equal(10, CursorRow(d))
        File.WriteAllText(d & "/note.txt", "for the device again")
        Assert.Equal(0, piece.pceWriteFile(d & "/note.txt"))
        Assert.Equal("for the device again", File.ReadAllText(d & "/fs/note.txt"))
        Assert.Equal(10, CursorRow(d))
        Assert.Equal(10001, piece.pceWriteFile(d & "/none.txt"))
        Using w As New BinaryWriter(File.Create(d & "/a.wav"))
            w.Write(New Byte(44 + 6 * 6400 - 1) {})
        End Using
        Dim t As Date = Now
        ' Another program reads the wave too.
        Using New FileStream(d & "/a.wav", FileMode.Open, FileAccess.Read, FileShare.Read)
            piece.pceWavePlay(d & "/a.wav")
        End Using
        Assert.True((Now - t).TotalMilliseconds >= 150)
        Assert.False(piece.isWavePlay)
        Assert.Equal(0, piece.pcePortGet(2))
        piece.pcePortInit(1, 0, 0, 0, 0)
        piece.pcePortSet(2, 42)
        Assert.Equal(42, piece.pcePortGet(2))
        Key(d, &H20)
        Key(d, &H1)
        Assert.Equal({&H20, &H1}, keys)
        piece.pceExit()
        Assert.False(piece.isInit)
    End Sub

End Class

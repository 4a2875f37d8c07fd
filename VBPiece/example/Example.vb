''' <summary>
''' A short example of VBPiece: inits the device, writes a file to it, paints text on its LCD,
''' plays a short wave, sets and reads a port, prints the keys pressed for a while, and exits.
''' The first argument is how many seconds it waits for keys (5 unless given).
''' </summary>
Module Example
    WithEvents Piece As New VBPiece

    Sub Main(ByVal args() As String)
        Dim seconds As Integer = If(args.Length > 0, CInt(args(0)), 5)
        If Piece.pceInit(0) <> 0 Then
            Console.WriteLine("init: no device")
            Exit Sub
        End If
        Console.WriteLine("init: ok")

        ' Writing a file sets the link up again and paints the screen as it was.
        Dim fn As String = Path.Combine(Path.GetTempPath(), "example.txt")
        File.WriteAllText(fn, "A file for the device.")
        Console.WriteLine("write file: " & Piece.pceWriteFile(fn))

        Piece.pceLCD.DrawString("Hello, VBPiece", New Font(FontFamily.GenericSansSerif, 8), Brushes.Black, 0, 0)
        Piece.pcePaint()
        Console.WriteLine("paint: ok")

        Dim wav As String = Path.Combine(Path.GetTempPath(), "example.wav")
        WriteWave(wav)
        Piece.pceWavePlay(wav)
        Console.WriteLine("wave: played")

        Piece.pcePortInit(1, 0, 0, 0, 0)
        Piece.pcePortSet(1, 42)
        Console.WriteLine("port 1: " & Piece.pcePortGet(1))

        Console.WriteLine("keys for " & seconds & " seconds:")
        Threading.Thread.Sleep(seconds * 1000)
        Piece.pceExit()
        Console.WriteLine("exit: ok")
    End Sub

    Private Sub Piece_KeyPress(ByVal Sender As Object, ByVal e As VBPiece.KeyPressEventArgs) Handles Piece.KeyPress
        Console.WriteLine("key: &H" & Hex(e.KeyCode))
    End Sub

    ''' <summary>
    ''' Half a second of a 440 Hz tone as 16-bit PCM at 16 kHz, behind a 44-byte header.
    ''' </summary>
    Private Sub WriteWave(ByVal fn As String)
        Dim n As Integer = 8000
        Using w As New BinaryWriter(File.Create(fn))
            w.Write("RIFF".ToCharArray) : w.Write(36 + n * 2) : w.Write("WAVEfmt ".ToCharArray) : w.Write(16)
            w.Write(1S) : w.Write(1S) : w.Write(16000) : w.Write(32000) : w.Write(2S) : w.Write(16S)
            w.Write("data".ToCharArray) : w.Write(n * 2)
            For i As Integer = 0 To n - 1
                w.Write(CShort(Math.Sin(i * 2 * Math.PI * 440 / 16000) * 8000))
            Next
        End Using
    End Sub
End Module

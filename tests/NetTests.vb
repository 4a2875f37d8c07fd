Public Class NetTests

    <Fact>
    Public Sub LinkSendsACommandThatTheOtherInstanceRuns()
        Dim a As Running = Running.Start(Running.Started)
        Dim b As Running = Running.Start(Running.Started)
        Assert.Equal(a.Msg("SET_MYPORT", "47101"), a.Type("SET MYPORT 47101"))
        b.Type("SET MYPORT 47102")
        b.Type("SET LINKIP 127.0.0.1")
        Assert.Equal(b.Msg("SET_LINKPORT", "47101"), b.Type("SET LINKPORT 47101"))
        Assert.Equal(b.Msg("LINK_SEND", "ECHO " & a.Folder & "/link.txt hi", "127.0.0.1"), b.Type("LINK ECHO " & a.Folder & "/link.txt hi"))
        Threading.Thread.Sleep(500)
        Assert.Equal({"hi"}, File.ReadAllLines(a.Folder & "/link.txt"))
        Assert.Equal(b.Msg("SET_MYPORT-ERR"), b.Type("SET MYPORT 47103"))
    End Sub

    <Fact>
    Public Sub LinkErrorsAndTheLinkList()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Equal(p.Msg("LINK_ERR"), p.Type("LINK ANS hi"))
        Assert.Equal(p.Msg("LL_ADD", "127.0.0.1"), p.Type("SET LL 127.0.0.1"))
        Assert.Equal(p.Msg("LL_ERR", "127.0.0.1"), p.Type("SET LL 127.0.0.1"))
        Assert.Equal({"127.0.0.1"}, File.ReadAllLines(p.Folder & "/M_SYSTEM.LKD"))
    End Sub

    <Fact>
    Public Sub WakeOnLanSendsTheMagicPacketToItsSetting()
        Dim p As Running = Running.Start(Running.Started, "[SET]", "WOLIP=127.0.0.1")
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 9001))
            listener.Client.ReceiveTimeout = 3000
            Assert.Equal(p.Msg("WOL_SEND"), p.Type("WOL 00-11-22-aa-BB-ff"))
            Dim got() As Byte = listener.Receive(Nothing)
            Dim mac() As Byte = {0, &H11, &H22, &HAA, &HBB, &HFF}
            Assert.Equal(New Byte() {255, 255, 255, 255, 255, 255}.Concat(Enumerable.Repeat(mac, 16).SelectMany(Function(m) m)), got)
        End Using
        Assert.Equal(p.Msg("WOL_ERR"), p.Type("WOL 00:11:22"))
        Assert.Equal(p.Msg("WOL_ERR"), p.Type("WOL 00:11:22:33:44-55-66"))
    End Sub

    ''' <summary>
    ''' CRC-32 as the sender of a MORISOBA packet computes it.
    ''' </summary>
    Private Shared Function Crc32(ByVal s As String) As UInteger
        Dim c As UInteger = &HFFFFFFFFUI
        For Each ch As Char In s
            c = c Xor AscW(ch)
            For k As Integer = 1 To 8
                c = If((c And 1UI) = 1UI, (c >> 1) Xor &HEDB88320UI, c >> 1)
            Next
        Next
        Return Not c
    End Function

    Private Shared Sub Send(ByVal Id As UInteger, ByVal Cmd As Integer)
        Using c As New UdpClient
            Dim b() As Byte = {CByte(Id >> 24), CByte((Id >> 16) And 255), CByte((Id >> 8) And 255), CByte(Id And 255), CByte(Cmd >> 8), CByte(Cmd And 255)}
            c.Send(b, 6, "127.0.0.1", 15075)
        End Using
        Threading.Thread.Sleep(400)
    End Sub

    <Fact>
    Public Sub MorisobaPacketWithTheRightIdRunsTheRegisteredCommand()
        Dim p As Running = Running.Start(Running.Started)
        Dim f As String = p.Folder & "/m.txt"
        Assert.Equal(p.Msg("MORISOBA_CHGPW"), p.Type("MORISOBA PASS1 secret"))
        Assert.Equal(Hex(Crc32("secret")), p.Ini("MORISOBA", "PASS1"))
        Assert.Equal(p.Msg("MORISOBA_REG", "7"), p.Type("MORISOBA 7 ECHO " & f & " seven"))
        p.Type("MORISOBA 8 =7")
        p.Type("MORISOBA 9 HIDE")
        p.Type("MORISOBA 10 SHOW")
        Assert.Equal(p.Msg("MORISOBA_START"), p.Type("MORISOBA START"))
        Threading.Thread.Sleep(300)
        Dim id As UInteger = Crc32(Hex(Crc32("secret")))
        Send(id, 7)
        Send(id, 8)
        Send(id Xor 1UI, 7)
        Assert.Equal({"seven", "seven"}, File.ReadAllLines(f))
        Send(id, 9)
        Assert.False(p.Window.Visible)
        Send(id, 10)
        Assert.True(p.Window.Visible)
        p.Type("MORISOBA PASS2 other")
        Send(Crc32(Hex(Crc32("other"))), 7)
        Assert.Equal(3, File.ReadAllLines(f).Length)
        Assert.Equal(p.Msg("MORISOBA_STOP"), p.Type("MORISOBA STOP"))
        Threading.Thread.Sleep(300)
        Send(id, 7)
        Assert.Equal(3, File.ReadAllLines(f).Length)
    End Sub

    <Fact>
    Public Sub MorisobaErrors()
        Dim p As Running = Running.Start(Running.Started)
        Assert.Equal(p.Msg("MORISOBA_ERR2"), p.Type("MORISOBA START"))
        Assert.Equal(p.Msg("MORISOBA_ERR4"), p.Type("MORISOBA 501 ANS x"))
        p.Type("MORISOBA PASS1 secret")
        p.Type("MORISOBA 9 =9")
        p.Type("MORISOBA START")
        Threading.Thread.Sleep(300)
        Send(Crc32(Hex(Crc32("secret"))), 9)
        Assert.Equal(p.Msg("MORISOBA_ERR3"), p.Answer)
        p.Type("MORISOBA STOP")
    End Sub

End Class

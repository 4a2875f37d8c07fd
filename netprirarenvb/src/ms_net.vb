Option Strict Off
Option Explicit On 
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

Public Class ms_net

    ''' <summary>
    ''' Raised on the listener thread that WaitUdp runs on, once per received datagram, with the
    ''' bytes decoded by Encoding.Default. Handlers therefore run on that thread, not on the
    ''' window's thread.
    ''' </summary>
    Public Event UdpReceived(ByVal Sender As Object, ByVal e As UdpReceivedEventArgs)
    ''' <summary>
    ''' Created unbound and shared by Link and SendWakeOnLan, so the first send goes out from a
    ''' local port the system picks.
    ''' </summary>
    Public Client As New UdpClient

    ''' <summary>
    ''' Destination for Link. LINKIP sets the host and LINKPORT sets the port.
    ''' </summary>
    Dim RemoteHost As String
    Dim RemotePort As Integer

    ''' <summary>
    ''' The local port WaitUdp binds to. It is written just before the listener thread starts.
    ''' </summary>
    Dim Bind As Integer

    ''' <summary>
    ''' Handles the LINKIP, LINKPORT and MYPORT subcommands and ignores any other fnc without an
    ''' answer. Val reads only the leading number of fnc2, so a port that isn't numeric becomes 0.
    ''' </summary>
    Public Sub Cmd_Set_Link(ByVal fnc As String, ByVal fnc2 As String)
        Dim th As Thread
        Select Case fnc
            Case "LINKIP"
                RemoteHost = fnc2
                ShowAnswer("SET_LINKIP", OkTone)
            Case "LINKPORT"
                RemotePort = Val(fnc2)
                ShowAnswer("SET_LINKPORT", OkTone)
            Case "MYPORT"
                ' LinkListening works as a one-listener latch. A second MYPORT is refused until
                ' WaitUdp fails to bind and clears it.
                If LinkListening = 0 Then
                    LinkListening = 1
                    Bind = Val(fnc2)
                    th = New Thread(AddressOf WaitUdp)
                    th.Start()
                    ShowAnswer("SET_MYPORT", OkTone)
                Else
                    ShowAnswer("SET_MYPORT-ERR", NgTone)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Creates an empty link list file when none exists, because AddToLinkList opens it with
    ''' FileMode.Open and would fail on a missing file.
    ''' </summary>
    Public Sub LL_Make()
        If Dir(LinkListFileName) = "" Then
            Dim fs As New FileStream(LinkListFileName, FileMode.OpenOrCreate)
            Dim sw As New StreamWriter(fs)
            fs.Close()
        End If
    End Sub

    ''' <summary>
    ''' Appends fnc as a new line unless an identical line is already there, and reads the whole
    ''' file before deciding. At end of file rs is Nothing, which VB compares equal to an empty
    ''' string, so an empty fnc always counts as already listed.
    ''' </summary>
    Public Sub AddToLinkList(ByVal fnc As String)
        Dim rs As String
        Dim fl As Integer
        fl = 0
        Dim fs_T As New FileStream(LinkListFileName, FileMode.Open)
        Dim sr_T As New StreamReader(fs_T)
        Do
            rs = sr_T.ReadLine
            If rs = fnc Then
                fl = 1
            End If
        Loop Until (rs Is Nothing)
        fs_T.Close()
        ' Set on both branches, so it is in place for the LL_ERR answer as well as the LL_ADD
        ' answer.
        MessageDefs(0) = fnc
        If fl = 1 Then
            ShowAnswer("LL_ERR", NgTone)
        Else
            Dim fs As New FileStream(LinkListFileName, FileMode.Append)
            Dim sw As New StreamWriter(fs)
            sw.WriteLine(fnc)
            sw.Flush()
            fs.Close()
            ShowAnswer("LL_ADD", OkTone)
        End If
    End Sub

    ''' <summary>
    ''' Builds the 102-byte packet (indices 0 to 101): six 0xFF bytes, then the six MAC bytes
    ''' repeated 16 times, giving 6 + 96. Returns -1 for input shorter than 17 characters or with
    ''' fewer than six parts, and 0 after sending.
    ''' </summary>
    Public Function SendWakeOnLan(ByVal MacAdd As String) As Long
        Dim WolByte(101) As Byte
        Dim a, b, c As Integer
        Dim Ra() As String
        Dim h As Integer

        ' A MAC written as six two-digit pairs is 17 characters long. Its third character is then
        ' taken as the separator, so dashes work as well as colons.
        If Len(MacAdd) < 17 Then
            Return -1
        End If

        ' 4 代入文字列の「:」を区切り文字として分割し配列に格納
        Ra = Split(MacAdd, Mid(MacAdd, 3, 1))
        ' 5 配列の大きさが見つかった個数と異なっていた場合
        If UBound(Ra) < 5 Then
            Return -1
        End If

        a = 0
        Do
            WolByte(a) = &HFF
            a = a + 1
        Loop Until a > 5

        b = 1
        Do
            c = 0
            Do
                ' Val("&H" & "1A") reads hexadecimal and gives 26, and a pair that isn't hex gives
                ' 0. The first loop leaves a at 6, so the sixteen copies fill indices 6 to 101.
                WolByte(a) = Val("&H" & Ra(c))
                a = a + 1
                c = c + 1
            Loop Until c > 5
            b = b + 1
        Loop Until b > 16

        ' The target is [SET] WOLIP of M_SYSTEM.INI, the broadcast address unless set.
        b = Client.Send(WolByte, WolByte.Length, Gini("SET", "WOLIP", "255.255.255.255", MSini), 9001)

        Return 0
    End Function

    ''' <summary>
    ''' Works only while a listener is running. It sends "ownIPv4|fnc" to RemoteHost:RemotePort, and
    ''' when the host has several IPv4 addresses, the last one listed is used. A SocketException
    ''' becomes the LINK_SOCKETERR answer instead of propagating.
    ''' </summary>
    Public Sub Link(ByVal fnc As String)
        Dim ip As System.Net.IPAddress
        Dim Ans As String
        Dim MyHost As String
        Dim MyIP As String
        Dim SendData As Byte()

        MessageDefs(0) = fnc
        MessageDefs(1) = RemoteHost

        If LinkListening = 1 Then
            MyHost = System.Net.Dns.GetHostName()
            For Each ip In System.Net.Dns.GetHostByName(MyHost).AddressList
                If ip.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    MyIP = ip.ToString
                End If
            Next

            MyIP = MyIP & "|"
            SendData = System.Text.Encoding.Default.GetBytes(MyIP & fnc)
            Try
                Client.Send(SendData, SendData.Length, RemoteHost, RemotePort)
                Ans = "LINK_SEND"
                ShowAnswer(Ans, OkTone)
            Catch ex As System.Net.Sockets.SocketException
                Ans = "LINK_SOCKETERR"
                ShowAnswer(Ans, NgTone)
            End Try
        Else
            ShowAnswer("LINK_ERR", NgTone)
        End If

    End Sub

    Public Sub Cmd_Wol(ByVal fnc As String)
        Dim rc As Integer
        rc = SendWakeOnLan(fnc)
        If rc = 0 Then
            ShowAnswer("WOL_SEND", OkTone)
        Else
            ShowAnswer("WOL_ERR", NgTone)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the thread started by MYPORT. If binding fails, it clears LinkListening so MYPORT
    ''' can be retried, answers SET_MYPORT-ERR2 and aborts the thread. Otherwise it loops forever:
    ''' it raises UdpReceived for each result that is not Nothing and pauses 50 ms between receives.
    ''' </summary>
    Public Sub WaitUdp()
        Dim listener As UDPClient2
        Dim Res As Byte()
        Try
            listener = New UDPClient2(Bind)
        Catch ex As SocketException
            LinkListening = 0
            ShowAnswer("SET_MYPORT-ERR2", NgTone)
            Thread.CurrentThread.Abort()
        End Try

        ' Marked as a background thread so this endless loop does not keep the process alive after
        ' the window closes.
        Thread.CurrentThread.IsBackground = True
        Do
            Res = listener.Receive(Nothing)
            If Res IsNot Nothing Then
                RaiseEvent UdpReceived(Me, New ms_net.UdpReceivedEventArgs(Encoding.Default.GetString(Res)))
            End If
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' Carries a received datagram that has already been decoded to text.
    ''' </summary>
    Public NotInheritable Class UdpReceivedEventArgs
        Inherits System.EventArgs

        Public ReceivedData As String

        Public Sub New(ByVal ReceivedData As String)
            Me.ReceivedData = ReceivedData
        End Sub
    End Class

End Class

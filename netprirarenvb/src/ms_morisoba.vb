Option Strict Off
Option Explicit On 
Imports System.Net.Sockets
Imports System.Threading

Module ms_morisoba
    Public Crc As New Crc32Calculator
    Public Pass1 As String
    Public Pass2 As String
    Dim LoopCount As Integer
    Dim thMori As String = ""

    Public Sub Cmd_Morisoba(ByVal fnc As String)
        Dim tmp() As String
        Dim tmth As Thread
        tmp = Split2(fnc, 1)
        Select Case UCase(tmp(0))
            ' A number from 1 to 500, written as goCmd looks it up.
            Case Format(Math.Min(Math.Max(Int(Val(tmp(0))), 1), 500))
                setCmd(tmp(0), tmp(1))
                MessageDefs(0) = tmp(0)
                ShowAnswer("MORISOBA_REG", OkTone)
            Case "START"
                If thMori = "" Then
                    Pass1 = Gini("MORISOBA", "PASS1", "", MSini)
                    Pass2 = Gini("MORISOBA", "PASS2", "", MSini)
                    If Pass1 <> "" Then
                        thMori = "run"
                        tmth = New Thread(AddressOf WaitUdp_morisoba)
                        tmth.Start()
                        ShowAnswer("MORISOBA_START", OkTone)
                    Else
                        ShowAnswer("MORISOBA_ERR2", NgTone)
                    End If
                End If
            Case "STOP"
                If thMori = "run" Then
                    thMori = "stop"
                    ShowAnswer("MORISOBA_STOP", OkTone)
                End If
            Case "PASS1"
                Pass1 = Hex(Crc.ComputeCrc(tmp(1), tmp(1).Length))
                Wini("MORISOBA", "PASS1", Pass1, MSini)
                ShowAnswer("MORISOBA_CHGPW", OkTone)
            Case "PASS2"
                Pass2 = Hex(Crc.ComputeCrc(tmp(1), tmp(1).Length))
                Wini("MORISOBA", "PASS2", Pass2, MSini)
                ShowAnswer("MORISOBA_CHGPW", OkTone)
            Case Else
                ShowAnswer("MORISOBA_ERR4", NgTone)
        End Select
    End Sub

    Public Sub WaitUdp_morisoba()
        Dim client As UDPClient2
        Dim Res As Byte()

        Try
            client = New UDPClient2(15075)
        Catch ex As SocketException
            thMori = ""
            ShowAnswer("MORISOBA_ERR1", NgTone)
            Thread.CurrentThread.Abort()
        End Try

        thMori = "run"
        Thread.CurrentThread.IsBackground = True
        Do
            Res = client.Receive(Nothing)
            ' The packet is handed to the window's thread, where the command may touch the window.
            If Res IsNot Nothing Then
                Form1.BeginInvoke(New Action(Of Byte())(AddressOf chkData), Res)
            End If
            Application.DoEvents()
            If thMori = "stop" Then
                Exit Do
            End If
            Thread.Sleep(50)
        Loop
        client.Close()
        client = Nothing
        thMori = ""
    End Sub

    Public Sub chkData(ByVal DT As Byte())
        Dim Pass1_BK As Integer
        Dim Pass2_BK As Integer
        Dim ID As Integer
        Dim Cmd As Integer

        ' A packet holds the four bytes of the id and two of the command number.
        If DT.Length < 6 Then Exit Sub
        Pass1_BK = Crc.ComputeCrc(Pass1, Pass1.Length)
        Pass2_BK = Crc.ComputeCrc(Pass2, Pass2.Length)

        ID = CInt(DT(0)) << 24
        ID = ID + (CInt(DT(1)) << 16)
        ID = ID + (CInt(DT(2)) << 8)
        ID = ID + (DT(3) << 0)
        Cmd = CInt(DT(4)) << 8
        Cmd = Cmd + (DT(5) << 0)

        If (Pass1 <> "" And Pass1_BK = ID) Or (Pass2 <> "" And Pass2_BK = ID) Then
            LoopCount = 0
            goCmd(Cmd)
        End If

    End Sub

    Public Sub goCmd(ByVal N As Integer)
        Dim tmp As String
        Dim tmp2 As String()
        Dim kind As Double
        tmp = Gini("MORISOBA", N.ToString, "", MSini)
        If tmp <> "" Then
            tmp2 = Split(tmp, " ", 2)
            kind = Val(tmp2(0))
            If kind = 1 Then
                GoNext(tmp2(1), False)
            ElseIf kind = 2 Then
                LoopCount = LoopCount + 1
                If LoopCount < 500 Then
                    goCmd(Val(tmp2(1)))
                Else
                    ShowAnswer("MORISOBA_ERR3", NgTone)
                End If
            End If
        End If
    End Sub

    Public Sub setCmd(ByVal fnc1 As String, ByVal fnc2 As String)
        If Left(fnc2, 1) = "=" Then
            Wini("MORISOBA", fnc1, "2 " & fnc2.Substring(1), MSini)
        Else
            Wini("MORISOBA", fnc1, "1 " & fnc2, MSini)
        End If
    End Sub

End Module

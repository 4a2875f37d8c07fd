Option Strict Off
Option Explicit On 
Module ms_media

    Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer

    Public Sub PlayCdAudio(ByVal fnc As String)
        Dim Ans As String
        Dim Ans_T As Integer
        Dim tmp() As String
        Ans_T = OkTone
        If fnc <> "" Then
            tmp = Split2(fnc, 1)
            If tmp(1) <> "" Then
                Select Case UCase(tmp(0))
                    Case "RP"
                        Ans = MciPlayer.RePeat(Val(tmp(1)))
                        If Ans = "" Then
                            MessageDefs(0) = tmp(1)
                            Ans = "CDDA_RP"
                        End If
                    Case Else
                        MciPlayer.SendMciCommand(fnc, Ans)
                End Select
            Else
                Select Case UCase(tmp(0))
                    Case "OPEN"
                        MciPlayer.SendMciCommand("OPEN CDAUDIO ALIAS CDDA", Ans)
                        MciPlayer.MusicDevice = "CDDA"
                        Ans = "CDDA_OPEN"
                    Case "PLAY"
                        MciPlayer.SendMciCommand("PLAY CDDA", Ans)
                        Ans = "CDDA_PLAY"
                    Case "STOP"
                        MciPlayer.SendMciCommand("STOP CDDA", Ans)
                        MciPlayer.RepeatState = 0
                        Ans = "CDDA_STOP"
                    Case "CLOSE"
                        MciPlayer.SendMciCommand("CLOSE CDDA", Ans)
                        Ans = "CDDA_CLOSE"
                    Case Else
                        MciPlayer.SendMciCommand(fnc, Ans)
                End Select
            End If
        Else
            Ans = "CDDA_ERR"
            Ans_T = NgTone
        End If
        ShowAnswer(Ans, Ans_T)
    End Sub


    Public Sub WavPlay(ByVal fnc As String, ByVal fnc2 As String)
        Dim PMode As Integer
        If Not (IsNumeric(fnc2)) Then
            fnc2 = "0"
        End If
        PMode = fnc2
        PlaySound(fnc, 0, PMode)
    End Sub

    Public Sub Cmd_MCI(ByVal fnc As String)
        Dim Ans As String
        Dim Result As Long
        Result = MciPlayer.SendMciCommand(fnc, Ans)
        MessageDefs(0) = Ans
        MessageDefs(1) = Format(Result, "")
        If Result = 0 Then
            ShowAnswer("MCI_OK", OkTone)
        Else
            ShowAnswer("MCI_ERR", NgTone)
        End If
    End Sub

    Public Sub Cmd_Media(ByVal fnc As String, ByVal fnc2 As String)
        Dim tmp() As String
        Select Case fnc
            Case "BEEP"
                Beep()
            Case "CDDA"
                PlayCdAudio(fnc2)
            Case "WAVE"
                tmp = Split2(fnc2, 1)
                WavPlay(tmp(0), tmp(1))
        End Select
    End Sub

End Module

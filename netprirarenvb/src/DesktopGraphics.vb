Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Module DesktopGraphics
    Public Declare Function SystemParametersInfo Lib "User32" Alias "SystemParametersInfoA" (ByVal uAction As Integer, ByVal uParam As Integer, ByVal lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
    Public Declare Function SystemParametersInfoS Lib "User32" Alias "SystemParametersInfoA" (ByVal uAction As Integer, ByVal uParam As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpvParam As String, ByVal fuWinIni As Integer) As Integer

    Public Function ShowAnswer(ByVal fnc As String, ByVal N As Integer)
        'ANSWER　表示する

        Dim D As Integer
        Dim W() As String

        ' Only the first underscore splits, so "SKIN_NOSKINNAME" gives "SKIN" and "NOSKINNAME";
        ' text without one is shown as it is.
        W = Split(fnc, "_", 2)
        If UBound(W) = 1 Then
            Ans_Msg = Gini(W(0), W(1), fnc, MSGini)
        Else
            Ans_Msg = fnc
        End If
        Dim SkinSec As String = ""
        Dim WAV As String = ""
        ' Message text may carry extras as "text|sound|skin"; the skin part is optional and parts
        ' after it are ignored.
        If InStr(Ans_Msg, "|") <> 0 Then
            W = Split(Ans_Msg, "|")
            Ans_Msg = W(0)
            WAV = W(1)
            If UBound(W) >= 2 Then SkinSec = W(2)
        End If
        D = CInt(Form1.Tag)
        Ans_Msg = Conv_MSG(Ans_Msg)
        ' Tag 1 shows text, tag 2 shows the balloon; any other tag shows nothing, but the sound
        ' still plays.
        Select Case D
            Case 1
                AnsText(N)
            Case 2
                ' An answer that set a temporary skin leaves AnswerCode at 1, so the next balloon first
                ' restores the saved SEC skin.
                If Skin_Data.AnswerCode = 1 Then
                    Skin_Data.AnswerCode = 0
                    Cmd_Skin(Skin_Data.SEC)
                End If
                If SkinSec <> "" Then
                    Cmd_Skin(SkinSec, 0)
                End If
                'ウィンドウ
                AnsWind(N)
        End Select
        If WAV <> "" Then
            ' A sound without a space gets " 1" appended, e.g. "a.wav" becomes "a.wav 1".
            If InStr(WAV, " ") = 0 Then
                WAV &= " 1"
            End If
            Call ms_media.Cmd_Media("WAVE", WAV)
        End If
        ' Ans_Bool is -1 (True) for every tone except NgTone.
        If N = NgTone Then
            Ans_Bool = 0
        Else
            Ans_Bool = -1
        End If
    End Function

    Public Function AnsText(ByVal N As Integer)
        AnswerType = N * 10
        Form1.TextBox2.Text = Ans_Msg
        Form1.TextBox2.Refresh()
    End Function

    Public Sub AnsWind(ByVal N As Integer)
        ' N = -2 only hides the balloon; it is shown only while the main window is visible.
        If N = -2 Then
            Form2.Hide()
        ElseIf Form1.Visible = True Then
            Form2.TimeoutTicks = N
            Form2.ElapsedTicks = 0
            Form2.TextBox1.Text = Ans_Msg
            Form2.MsgWinPos()
            Form2.Show()
            Form2.Refresh()
            If Form1.TopMost = False Then
                Form1.Focus()
            End If
        End If
    End Sub

    Public Sub Cmd_Ans(ByVal fnc As String)
        Dim W() As String
        W = Split2(fnc, 1)
        ' A missing tone defaults to OkTone; Val ignores the leading space that Str adds.
        If W(1) = "" Then
            W(1) = Str(OkTone)
        End If
        ShowAnswer(W(0), CInt(Val(W(1))))
    End Sub

    Public Sub Cmd_Kabe(ByVal fnc As String)
        Dim buf As String
        buf = C34Chk(fnc, 0)
        ' Action 20 sets the wallpaper; 3 saves the setting and broadcasts the change.
        Dim flags As Integer = SystemParametersInfoS(20, 0, buf, 3)
        MessageDefs(0) = fnc
        ShowAnswer("KABE_CHG", OkTone)
    End Sub

    Public Sub Cmd_Mbox(ByVal fnc As String)
        Dim W() As String
        W = Split2(fnc, 1)
        If W(1) = "" Then
            W(1) = App.ProductName()
        End If
        MsgBox(W(0), MsgBoxStyle.OkOnly + MsgBoxStyle.Information, W(1))
        Form1.TextBox1.Focus()
    End Sub

    Public Function Sch_Skin(ByVal SkN As String) As Byte
        Dim buf As String
        Dim R As Byte = 0
        buf = Div_D_F_D(Skin_FN) + "\" + Gini(SkN, "FileName", "0", Skin_FN)
        If SCH_File(buf) <> "" Then R = 1
        Sch_Skin = R
    End Function

    Public Sub Cmd_Skin(ByVal SK_SC As String, Optional ByVal N As Integer = 1)
        MessageDefs(0) = SK_SC
        If Form1.Tag() = 2 Then
            If Sch_Skin(SK_SC) = 1 Then
                Skin_Data.FileName = Gini(SK_SC, "FileName", "", Skin_FN)
                If Skin_Data.FileName = "" Then
                    SK_SC = Gini("SYSTEM", "SKIN", "", MSini)
                    Skin_Data.FileName = Gini(SK_SC, "FileName", "", Skin_FN)
                End If
                Skin_Data.FrameRightX = CLng(Gini(SK_SC, "FRX", "0", Skin_FN))
                Skin_Data.FrameRightY = CLng(Gini(SK_SC, "FRY", "0", Skin_FN))
                Skin_Data.FrameLeftX = CLng(Gini(SK_SC, "FLX", "0", Skin_FN))
                Skin_Data.FrameLeftY = CLng(Gini(SK_SC, "FLY", "0", Skin_FN))
                Skin_Data.ImageY = CLng(Gini(SK_SC, "IY", "0", Skin_FN))
                Skin_Data.ImageWidth = CLng(Gini(SK_SC, "IW", "0", Skin_FN))
                ' N = 0 marks the skin as temporary for one answer and keeps SEC unchanged; any
                ' other N makes it the saved skin.
                If N <> 0 Then
                    Skin_Data.SEC = SK_SC
                Else
                    Skin_Data.AnswerCode = 1
                End If
                Form1.Form_View(Div_D_F_D(Skin_FN) & "\" & Skin_Data.FileName)
                Form2.Re_WindPos()
            Else
                MessageDefs(1) = Gini(SK_SC, "FileName", "", Skin_FN)
                ' An empty FileName means the section names no file; otherwise the file was not
                ' found.
                If MessageDefs(1) = "" Then
                    ShowAnswer("SKIN_NOSKINNAME", NgTone)
                Else
                    ShowAnswer("SKIN_NOSKINFILE", NgTone)
                End If
            End If
        Else
            ShowAnswer("SKIN_NOSKINMODE", NgTone)
        End If
    End Sub

    Public Sub Cmd_SS(ByVal fnc As String)
        'スクリーンセーバの設定

        Dim flags As Integer
        If UCase(fnc) = "ON" Then
            ' このコードを使用して、スクリーン セーバーを起動します。
            flags = SystemParametersInfo(17, 1, 0, 3)
            ShowAnswer("SS_ON", OkTone)

        ElseIf UCase(fnc) = "OFF" Then
            ' このコードを使用して、スクリーン セーバーを停止します。
            flags = SystemParametersInfo(17, 0, 0, 3)
            ShowAnswer("SS_OFF", OkTone)
        End If
    End Sub

    Public Sub Cmd_Grph(ByVal fnc As String)
        Select Case fnc
            Case "CLS"
                ShowAnswer("", -2)
            Case "SMALL"
                Form1.WindowState = FormWindowState.Minimized
            Case "HIDE"
                Form1.Hide()
            Case "SHOW"
                Form1.Show()

        End Select
    End Sub

    Public Sub Cmd_Ver()
        If Form1.Tag() = 2 Then
            ShowAnswer(App.ProductName & vbNewLine & "Version " & Ver & vbNewLine & vbNewLine & "DORNENIA-soft priraren", OkTone)
        Else
            ShowAnswer(App.ProductName & " Version " & Ver & "  DORNENIA-soft priraren", OkTone)
        End If
    End Sub

    Public Sub Cmd_Write()
        Save_XY()
        Save_His()
        ShowAnswer("SYSTEM_XYW", OkTone)
    End Sub
End Module

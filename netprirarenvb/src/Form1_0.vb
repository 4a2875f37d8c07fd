''' <summary>
''' The main window's base: the command box, the answer line, the polling timer, the link and the
''' tray icon. Form1_1 (text mode, Tag 1) and Form1_2 (skin mode, Tag 2) lay them out.
''' </summary>
Public MustInherit Class Form1_0
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextBox1 As New System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As New System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As New System.Windows.Forms.Timer
    Friend WithEvents udpc As New ms_net
    Friend WithEvents NotifyIcon1 As New System.Windows.Forms.NotifyIcon

    Sub New()
        StartPosition = System.Windows.Forms.FormStartPosition.Manual
        TextBox1.AllowDrop = True
        TextBox2.ReadOnly = True
        TextBox2.TabStop = False
        ' Ticks of 100 ms: AnsText sets AnswerType to N x 10, so an answer stays N seconds.
        Timer1.Interval = 100
        Controls.Add(TextBox1)
        Controls.Add(TextBox2)
    End Sub

    Public MustOverride Sub Form_View(ByVal FN As String)

    Public Sub setTaskTray()
        NotifyIcon1.Icon = Icon
        NotifyIcon1.Text = App.ProductName()
        NotifyIcon1.Visible = True
    End Sub

    Private Sub ShowWindow()
        Show()
        If WindowState = System.Windows.Forms.FormWindowState.Minimized Then WindowState = System.Windows.Forms.FormWindowState.Normal
        Activate()
    End Sub

    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.Enter
                Dim Cmd As String = TextBox1.Text
                e.SuppressKeyPress = True
                TextBox1.Text = ""
                NowHis = 0
                GoNext(Cmd)
            Case System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.Down
                e.Handled = True
                If e.KeyCode = System.Windows.Forms.Keys.Down Then
                    If NowHis > 0 Then NowHis -= 1
                ElseIf NowHis < MaxHis - 1 AndAlso CommandHistory(NowHis + 1) <> "" Then
                    NowHis += 1
                End If
                TextBox1.Text = CommandHistory(NowHis)
                TextBox1.SelectionStart = Len(TextBox1.Text)
        End Select
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Dim Cmd As String = Nothing
        CheckFunctionKeys()
        If ClipFlg = 1 Then ClipExec()
        ' The timer marks are read once a minute; a TIMER1 mark (2) is cleared once it ran.
        If Format(Now, "HH:mm") <> Tmr_C Then
            Tmr_C = Format(Now, "HH:mm")
            Dim rc As Integer = CheckTimer(Tmr_C, Cmd)
            If rc <> 0 Then GoNext(Cmd)
            If rc = 2 Then MarkTimer(Tmr_C, "")
        End If
        CheckRepeatPlayback()
        If AnswerType > 0 Then
            AnswerType -= 1
            If AnswerType = 0 Then TextBox2.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' WaitUdp raises this on its own thread with "ip|command"; the command runs on the window's.
    ''' </summary>
    Private Sub udpc_UdpReceived(ByVal Sender As Object, ByVal e As ms_net.UdpReceivedEventArgs) Handles udpc.UdpReceived
        Dim Cmd As String = Mid(e.ReceivedData, InStr(e.ReceivedData, "|") + 1)
        BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub() GoNext(Cmd)))
    End Sub

    ''' <summary>
    ''' WM_HOTKEY with the id that Load_HotKey and Set_HotKey register.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = &H312 And m.WParam.ToInt32 = &H3E8 Then ShowWindow()
        MyBase.WndProc(m)
    End Sub

    Private Sub TextBox1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBox1.DragEnter
        e.Effect = System.Windows.Forms.DragDropEffects.Copy
    End Sub

    Private Sub TextBox1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TextBox1.DragDrop
        HandleDragDrop(e, TextBox1)
    End Sub

    Private Sub NotifyIcon1_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles NotifyIcon1.DoubleClick
        ShowWindow()
    End Sub

    ''' <summary>
    ''' Closing the window ends the program as a typed "." does, so the history saved from its second
    ''' entry keeps the last command; Tag 0 keeps MainEnd from closing it again.
    ''' </summary>
    Private Sub Form1_0_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Tag <> 0 Then
            Tag = 0
            GoNext(".")
        End If
    End Sub

End Class

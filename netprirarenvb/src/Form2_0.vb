' Shows a borderless balloon message window beside the main window and keeps it there. MsgWinPos
' compares the main window's bounds with those cached in BF_RC and only moves, re-skins and
' re-stacks the balloon when they differ. Re_WindPos clears that cache to force the next
' reposition. While the balloon is visible, Timer2 keeps calling MsgWinPos, and Timer1 counts
' ticks to hide it after TimeoutTicks. Double-clicking the balloon also hides it through
' Wind_hide.
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Public Class Form2_0

    ''' <summary>
    ''' Main window bounds at the last placement; an all-zero rectangle means the balloon must be
    ''' placed again.
    ''' </summary>
    Dim BF_RC As New Rectangle
    ''' <summary>
    ''' Balloon bitmap that Paint draws; the old one is disposed each time a new one is chosen.
    ''' </summary>
    Dim picB As Bitmap
    ''' <summary>
    ''' Number of Timer1 ticks before auto-hide; zero or less turns the timeout off.
    ''' </summary>
    Public TimeoutTicks As Integer
    Public ElapsedTicks As Integer

    ''' <summary>
    ''' Making the background colour the TransparencyKey lets only the painted balloon bitmap show.
    ''' </summary>
    Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。
        'VB.NET仕様！以下、大きく変更
        Me.TransparencyKey = Me.BackColor

    End Sub

    Sub MsgWinPos()
        Dim URx As Integer, msw As Integer
        Dim rec As New Rectangle, rec2 As Rectangle
        Dim pic0 As Bitmap
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Form2_0))
        'メインウインドの位置、サイズの調査
        rec = System.Windows.Forms.Screen.GetBounds(ms_main.Form1)
        ' Half the width not used by the picture, e.g. Width 300 and picWidth 280 give 10; CInt
        ' rounds a half to even, so 9.5 becomes 10.
        msw = CInt((ms_main.Form1.Width - CType(ms_main.Form1, Form1_2).picWidth) / 2) 'ウィンドウ枠の幅

        'バルーンフォームの位置修正の必要性を検査
        If ms_main.Form1.Bottom = BF_RC.Bottom And _
           ms_main.Form1.Left = BF_RC.Left And _
           ms_main.Form1.Right = BF_RC.Right And _
           ms_main.Form1.Top = BF_RC.Top Then
            Exit Sub
        End If

        '位置修正が要求されたら、まずフォームを非表示に
        Me.Hide()
        ' Leaving this out would leak one bitmap on every reposition.
        If picB IsNot Nothing Then picB.Dispose()
        'メインウインドの右にバルーン領域が有るかどうかの検査
        If ms_main.Form1.Right + Me.Width - 60 > rec.Right Then
            ' The left-tailed image is used when the balloon, overlapping the main window by 60
            ' pixels, would cross that screen's right edge, e.g. Right 1800 + Width 200 - 60 =
            ' 1940 > 1920.
            pic0 = CType(resources.GetObject("picL.Image"), System.Drawing.Bitmap)
            ' The top-left pixel's colour becomes transparent across the whole image.
            pic0.MakeTransparent(pic0.GetPixel(0, 0))
            picB = pic0
            TextBox1.Left = 8 'テキストボックスのxだけ（VB6は+16だった）！
            'メインウインドの左側に表示（バルーンのしっぽが右）
            URx = CInt(ms_main.Form1.Left + msw + Skin_Data.FrameLeftX - Me.Width)
            ' Only the Y of rec2 is used, as the new Top.
            rec2.Y = CInt(ms_main.Form1.Top + Skin_Data.FrameLeftY - 34)
        Else
            pic0 = CType(resources.GetObject("picR.Image"), System.Drawing.Bitmap)
            pic0.MakeTransparent(pic0.GetPixel(0, 0))
            picB = pic0
            TextBox1.Left = 24 'テキストボックスのxだけ！
            'メインウインドの右側に表示（バルーンのしっぽが左）
            URx = CInt(ms_main.Form1.Left + msw + Skin_Data.FrameRightX)
            rec2.Y = CInt(ms_main.Form1.Top + Skin_Data.FrameRightY - 34)
        End If
        Me.Left = URx
        Me.Top = rec2.Y
        Me.Show()

        ' HWND_TOPMOST keeps the balloon above ordinary windows.
        Call SetWindowPos(Me.Handle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE Or SWP_SHOWWINDOW)

        ' Passing the balloon's handle as the insert-after window stacks the main window directly
        ' beneath the balloon.
        Call SetWindowPos(ms_main.Form1.Handle, Me.Handle.ToInt32, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE Or SWP_SHOWWINDOW)

        ' Saving the bounds makes the following Timer2 ticks return early until the main window
        ' moves or resizes.
        BF_RC.X = ms_main.Form1.Left
        BF_RC.Y = ms_main.Form1.Top
        BF_RC.Height = ms_main.Form1.Height
        BF_RC.Width = ms_main.Form1.Width
    End Sub

    ''' <summary>
    ''' Zeroing the cache makes the next MsgWinPos call reposition unless the main window's bounds
    ''' are all zero too.
    ''' </summary>
    Sub Re_WindPos()
        BF_RC.X = 0
        BF_RC.Y = 0
        BF_RC.Width = 0 'ウィンドウサイズ
        BF_RC.Height = 0 'ウィンドウサイズ
    End Sub

    ''' <summary>
    ''' AnswerCode is cleared before Cmd_Skin runs, so that call happens only once per flag.
    ''' </summary>
    Sub Wind_hide()
        'ミキサーの初回起動警告の場合...
        If Skin_Data.AnswerCode = 1 Then
            Skin_Data.AnswerCode = 0
            Cmd_Skin(Skin_Data.SEC, 1)
        End If
        Me.Hide()
    End Sub

    Private Sub Form2_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        Wind_hide()
    End Sub

    Private Sub TextBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.DoubleClick
        Wind_hide()
    End Sub

    ''' <summary>
    ''' ElapsedTicks is never reset here, so callers must set it below TimeoutTicks. A TimeoutTicks
    ''' of zero or less never hides the balloon.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If TimeoutTicks > 0 Then
            ElapsedTicks = ElapsedTicks + 1
        End If
        ' With TimeoutTicks 3 and ElapsedTicks 0 the balloon hides on the third tick; zeroing
        ' TimeoutTicks first stops the counting.
        If TimeoutTicks > 0 And TimeoutTicks = ElapsedTicks Then
            TimeoutTicks = 0
            Wind_hide()
        End If
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Timer2.Tick
        ' Tracks the main window only while the balloon is shown.
        If Me.Visible = True Then
            MsgWinPos()
        End If
    End Sub

    ''' <summary>
    ''' Handing focus straight back to the form keeps the text box from holding input focus.
    ''' </summary>
    Private Sub TextBox1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.GotFocus
        'VB.NETバージョン！
        Me.Focus()
    End Sub

    Private Sub Form2_0_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        If Not (picB Is Nothing) Then
            e.Graphics.DrawImage(picB, 0, 0, picB.Width, picB.Height)
        End If
    End Sub

End Class

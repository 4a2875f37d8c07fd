Option Strict Off
Option Explicit On 
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
''' <summary>
''' Drives a 128-pixel-wide LCD device through VBPiece. It draws a three-item main menu, a paged
''' command-history list and a paged alias list, and moves a boxed cursor with the device keys. mode
''' decides which screen the keys act on.
''' </summary>
Public Class ms_piece
    ''' <summary>
    ''' Declared WithEvents so piece_KeyPress receives its KeyPress events.
    ''' </summary>
    WithEvents piece As New VBPiece
    Dim pceFont As New System.Drawing.Font(FontFamily.GenericSansSerif, 7)
    ''' <summary>
    ''' The current screen: メイン, 履歴, エイリアス or エラー. The same string is the header text and the
    ''' key-dispatch selector.
    ''' </summary>
    Dim mode As String
    ''' <summary>
    ''' Each cursor is a 1-based row. CurN is in the main menu (1 to 3), CurH is in CommandHistory,
    ''' and CurA is in the alias list.
    ''' </summary>
    Dim CurN As Integer
    Dim CurH As Integer
    Dim CurA As Integer
    ''' <summary>
    ''' Counts the entries in BatT. BatT is 0-based, so alias CurA is BatT(CurA - 1).
    ''' </summary>
    Dim MaxBat As Integer
    Dim BatT() As String


    ''' <summary>
    ''' Does nothing unless pieceif.dll is found on the search path and pceInit returns 0. In that
    ''' case all three cursors start at row 1 and the main menu is shown.
    ''' </summary>
    Public Sub init()
        If search.SCH_File("pieceif.dll") <> "" Then

            If piece.pceInit(0, 0) = 0 Then
                CurN = 1
                CurH = 1
                CurA = 1
                mode = "メイン"
                pceLCD_MainMenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' pceExit is called only once the device has been initialised.
    ''' </summary>
    Public Sub Finish()
        If piece.isInit Then
            piece.pceExit()
        End If
    End Sub

    ''' <summary>
    ''' Row 0 holds the header. List rows start at row 1, and each is drawn at y = row × font height
    ''' − 1.
    ''' </summary>
    Public Sub pceLCD_Header()
        piece.pceLCD.DrawString("マルチ・システム -" & mode & "-", pceFont, New System.Drawing.SolidBrush(Color.Black), 0, -1)
    End Sub

    Public Sub pceLCD_Clear()
        piece.pceLCD.Clear(Color.White)
        pceLCD_Header()
        piece.pcePaint()
    End Sub

    ''' <summary>
    ''' Items fill rows 1 to 3. The cursor box sits on row CurN, 127 pixels wide and one pixel
    ''' shorter than a row.
    ''' </summary>
    Public Sub pceLCD_MainMenu()
        With piece
            .pceLCD.Clear(Color.White)
            pceLCD_Header()
            .pceLCD.DrawString("履歴", pceFont, New System.Drawing.SolidBrush(Color.Black), 0, 1 * pceFont.Height - 1)
            .pceLCD.DrawString("エイリアス", pceFont, New System.Drawing.SolidBrush(Color.Black), 0, 2 * pceFont.Height - 1)
            .pceLCD.DrawString("マルチ・システムの終了", pceFont, New System.Drawing.SolidBrush(Color.Black), 0, 3 * pceFont.Height - 1)
            .pceLCD.DrawRectangle(New Pen(Color.Black), 0, CurN * pceFont.Height, 127, pceFont.Height - 1)
            .pcePaint()
        End With

    End Sub

    ''' <summary>
    ''' Shows seven history entries per page, on page p = (CurH - 1) \ 7. For CurH = 9, p = 1, so
    ''' entries 8 to 14 fill rows 1 to 7 and the box sits on row 9 − 7 = 2. Indices at or above
    ''' MaxHis are skipped, so the last page can be short.
    ''' </summary>
    Public Sub pceLCD_His()
        Dim i As Integer
        Dim p As Integer

        With piece
            .pceLCD.Clear(Color.White)
            pceLCD_Header()
            p = (CurH - 1) \ 7
            For i = (p * 7 + 1) To (p * 7 + 7)
                If i < MaxHis Then
                    .pceLCD.DrawString(CommandHistory(i), pceFont, New System.Drawing.SolidBrush(Color.Black), 0, (i - p * 7) * pceFont.Height - 1)
                End If
            Next
            .pceLCD.DrawRectangle(New Pen(Color.Black), 0, (CurH - p * 7) * pceFont.Height, 127, pceFont.Height - 1)
            .pcePaint()
        End With


    End Sub

    ''' <summary>
    ''' Uses the same seven-per-page layout as pceLCD_His, but row i shows BatT(i - 1) and the limit
    ''' is i &lt;= MaxBat.
    ''' </summary>
    Public Sub pceLCD_Ali()
        Dim i As Integer
        Dim p As Integer

        With piece
            .pceLCD.Clear(Color.White)
            pceLCD_Header()
            p = (CurA - 1) \ 7
            For i = (p * 7 + 1) To (p * 7 + 7)
                If i <= MaxBat Then
                    .pceLCD.DrawString(BatT(i - 1), pceFont, New System.Drawing.SolidBrush(Color.Black), 0, (i - p * 7) * pceFont.Height - 1)
                End If
            Next
            .pceLCD.DrawRectangle(New Pen(Color.Black), 0, (CurA - p * 7) * pceFont.Height, 127, pceFont.Height - 1)
            .pcePaint()
        End With


    End Sub

    ''' <summary>
    ''' Reloads BatT from the BAT section of MSini each time the alias screen is opened.
    ''' </summary>
    Public Sub Load_Ali()

        BatT = IniFile.GiniKeyN2("BAT", MSini)
        ' The number of aliases; an empty section comes back as one empty name.
        MaxBat = If(BatT(0) = "", 0, BatT.Length)
    End Sub

    ''' <summary>
    ''' Draws over the current screen without clearing it, on row 4, centred by treating each
    ''' character as pceFont.Size wide plus one extra. With size 7 and 9 characters, x = (128 − 70)
    ''' \ 2 = 29. Setting mode to エラー makes the next key of any kind return to the main menu.
    ''' </summary>
    Public Sub pceLCD_err(ByVal Err_Str As String)
        Dim x As Integer
        mode = "エラー"
        x = (128 - (Err_Str.Length + 1) * pceFont.Size) \ 2
        piece.pceLCD.DrawString(Err_Str, pceFont, New System.Drawing.SolidBrush(Color.Black), x, 4 * pceFont.Height - 1)
        piece.pcePaint()
    End Sub
    '---piece KeyPress---
    Private Sub piece_KeyPress(ByVal Sender As Object, _
            ByVal e As VBPiece.KeyPressEventArgs) _
            Handles piece.KeyPress
        ' VBPiece raises the key on its polling thread; the key is handled on the window's.
        If Form1.InvokeRequired Then
            Form1.BeginInvoke(New Action(Of Object, VBPiece.KeyPressEventArgs)(AddressOf piece_KeyPress), Sender, e)
            Exit Sub
        End If
        ' An UP or DOWN that would leave the range is undone without a redraw. Keys a screen does
        ' not list are ignored.
        Select Case mode
            Case "メイン"
                Select Case e.KeyCode
                    Case &H8 'UP
                        CurN -= 1
                        If CurN = 0 Then
                            CurN = 1
                        Else
                            pceLCD_MainMenu()
                        End If
                    Case &H4 'DOWN
                        CurN += 1
                        If CurN = 4 Then
                            CurN = 3
                        Else
                            pceLCD_MainMenu()
                        End If
                    ' Acts on the boxed row: it opens the history, opens the aliases only when at
                    ' least one exists, or passes "." to GoNext.
                    Case &H20 'ENTER
                        Select Case CurN
                            Case 1
                                mode = "履歴"
                                pceLCD_His()
                            Case 2
                                Load_Ali()
                                If MaxBat > 0 Then
                                    mode = "エイリアス"
                                    pceLCD_Ali()
                                Else
                                    pceLCD_err("<<登録されていません>>")
                                End If
                            Case 3
                                GoNext(".", False)
                        End Select
                End Select
            Case "履歴"
                Select Case e.KeyCode
                    Case &H8 'UP
                        CurH -= 1
                        If CurH = 0 Then
                            CurH = 1
                        Else
                            pceLCD_His()
                        End If
                    Case &H4 'DOWN
                        ' DOWN is clamped to MaxHis − 1 and then stepped back if that slot is
                        ' empty, so the cursor stops on the last filled history entry.
                        CurH += 1
                        If CurH > MaxHis - 1 Then
                            CurH = MaxHis - 1
                        End If
                        If CommandHistory(CurH) = Nothing Then
                            CurH = CurH - 1
                        Else
                            pceLCD_His()
                        End If
                    ' Jumps back a page of seven, stopping at 1. The history screen has no RIGHT
                    ' key.
                    Case &H2 'LEFT
                        CurH -= 7
                        If CurH < 1 Then
                            CurH = 1
                        End If
                        pceLCD_His()
                    Case &H20 'ENTER
                        GoNext(CommandHistory(CurH), False)
                    Case &H10 'ESC
                        mode = "メイン"
                        pceLCD_MainMenu()
                End Select
            Case "エイリアス"
                Select Case e.KeyCode
                    Case &H8 'UP
                        CurA -= 1
                        If CurA = 0 Then
                            CurA = 1
                        Else
                            pceLCD_Ali()
                        End If
                    Case &H4 'DOWN
                        CurA += 1
                        ' Unlike UP, DOWN redraws even when the cursor is already on the last
                        ' alias.
                        If CurA > MaxBat Then CurA = MaxBat
                        pceLCD_Ali()
                    Case &H2 'LEFT
                        CurA -= 7
                        If CurA < 1 Then
                            CurA = 1
                        End If
                        pceLCD_Ali()
                    Case &H1 'RIGHT
                        ' Jumps forward seven, stopping at the last alias.
                        CurA += 7
                        If CurA > MaxBat Then CurA = MaxBat
                        pceLCD_Ali()
                    Case &H20 'ENTER
                        ' Runs the boxed alias through GoNext.
                        GoNext(BatT(CurA - 1), False)
                    Case &H10 'ESC
                        mode = "メイン"
                        pceLCD_MainMenu()
                End Select
            Case "エラー"
                mode = "メイン"
                pceLCD_MainMenu()
        End Select

    End Sub

End Class

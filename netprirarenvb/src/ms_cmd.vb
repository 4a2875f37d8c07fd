' Handles the text commands that register batch aliases, compute RPN results into SET slots, wait,
' branch conditionally, run batch files line by line with GOTO jumps, append lines to files,
' XOR-convert files and change persisted settings. Each handler splits its argument with Split2,
' acts, fills the MessageDefs placeholders and then reports through ShowAnswer with a message key
' and a tone. Settings are written through Wini to MSini as they change. Goto_label and mode_Goto
' carry a jump from a line run through GoNext back into Cmd_Lbat, which then skips lines until the
' label appears.
Imports System.IO


Module ms_cmd

    ''' <summary>
    ''' Goto_label is compared against the upper-cased first token of each batch line, so it must
    ''' already be upper case to match. mode_Goto stays True while lines are being skipped, and
    ''' mode_Lbat is True only during a Cmd_Lbat run.
    ''' </summary>
    Public Goto_label As String
    Public mode_Goto As Boolean = False
    Public mode_Lbat As Boolean = False

    Public Sub Cmd_Bat(ByVal fnc As String)

        Dim rc As String
        Dim arg() As String

        arg = Split2(fnc, 1)

        '表示
        If arg(0) = "/?" Then
            ' "/?" followed by a name looks the name up. Any other first part is a name to
            ' register or, when the path is empty, to remove. The name is upper-cased on both
            ' paths.
            rc = LookupBatFile(UCase(arg(1)))

            ' MessageDefs slots fill the {0} and {1} placeholders of the answer text, so they must
            ' be set before ShowAnswer is called.
            MessageDefs(0) = arg(1)
            MessageDefs(1) = rc
            If rc <> "" Then
                ShowAnswer("BAT_VIEW", OkTone)      '{0}[{1}]　を表示しました
            Else
                ShowAnswer("BAT_ERR", NgTone)       '{0}は登録されていません
            End If

        Else
            arg(0) = UCase(arg(0))
            Add_Bat(arg(0), arg(1))

            '登録/解除
            MessageDefs(0) = arg(0)
            MessageDefs(1) = arg(1)
            If arg(1) <> "" Then
                ShowAnswer("BAT_ADD", OkTone)   '{0}[{1}] を 登録しました
            Else
                ShowAnswer("BAT_DEL", OkTone)   '{0}を解除しました
            End If

        End If

    End Sub

    ''' <summary>
    ''' A missing key makes the collection indexer raise an error, and On Error turns that into "",
    ''' so callers read "" as not registered.
    ''' </summary>
    Function LookupBatFile(ByVal fnc As String) As String

        On Error GoTo L0
        LookupBatFile = BatchCollection(fnc)

        Exit Function
L0:

        LookupBatFile = ""

    End Function

    Function Add_Bat(ByVal Fnc1 As String, ByVal fnc2 As String) As Integer

        ' A non-empty path is wrapped in double quotes before saving: C:\a b\x.bat is stored as
        ' "C:\a b\x.bat". An empty value is written as is, and Cmd_Bat reports that as removal.
        ' Load_Bat then reloads the collection so LookupBatFile sees the change.
        If fnc2 <> "" Then fnc2 = """" & fnc2 & """"

        Wini("BAT", Fnc1, fnc2, MSini)

        Call Load_Bat()

    End Function

    Public Sub Cmd_calcRPN(ByVal fnc As String)
        Dim errorLabel As Integer
        Dim answer As String
        Dim answerD As Double
        Dim arg() As String
        arg = Split2(fnc, 1)

        ' arg(0) names the target slot and arg(1) holds the expression. The result is stored by
        ' running a SET command through GoNext instead of writing SetD directly.
        answerD = calcRPN(arg(1), errorLabel)

        Select Case errorLabel
            Case 0
                answer = Format(answerD)
                ' Pads with zeros and keeps the last SetFIG characters. With SetFIG 5, 42 becomes
                ' "0000042" and then "00042"; with SetFIG 3, 123456 becomes "456".
                If SetFIG <> 0 Then answer = Right(New String("0"c, SetFIG) + answer, SetFIG)
                GoNext("SET " & Format(arg(0)) & " " + answer, True)

                MessageDefs(0) = arg(0)
                ShowAnswer("CALCRPN_DONE", OkTone)    '処理完了
            Case Else
                ' The error number selects the message key: errorLabel 2 reports "CALCRPN_ERR2".
                ShowAnswer("CALCRPN_ERR" & Format(errorLabel), NgTone)
        End Select

    End Sub

    Public Sub Cmd_Wait(ByVal fnc As String)

        MessageDefs(0) = fnc
        Form1.TextBox1.Text = ""

        ShowAnswer("WAIT_WAIT", -1)             '子機から呼ばれた時の為か？
        ' The argument is in seconds: "2.5" waits 2500 ms.
        Call Wait(Val(fnc) * 1000)
        ShowAnswer("", -2)                         '表示クリア

    End Sub

    ''' <summary>
    ''' Busy-waits N milliseconds against Environment.TickCount. DoEvents keeps the form processing
    ''' messages while it waits.
    ''' </summary>
    Function Wait(ByVal N As Long)

        Dim now As Double

        now = Environment.TickCount
        Do While now + N > Environment.TickCount
            System.Windows.Forms.Application.DoEvents()
        Loop

    End Function

    Function Cmd_IF(ByVal fnc As String)

        Dim arg() As String

        arg = Split2(fnc, 3)

        ' Only "==" and "!=" are recognised, and any other operator does nothing. Both sides are
        ' compared as plain strings, and on a match arg(3) runs as a command.
        Select Case (arg(1))
            Case "=="
                If arg(0) = arg(2) Then
                    GoNext(arg(3), False)

                End If
            Case "!="
                If arg(0) <> arg(2) Then
                    GoNext(arg(3), False)
                End If
        End Select

    End Function

    ''' <summary>
    ''' Runs the file one line at a time through GoNext. A line that starts a jump rewinds the file,
    ''' and later lines are skipped until the ":label" line is found. Execution resumes after the
    ''' label line, which is not run itself. If the label is never found, the rest of the file is
    ''' skipped.
    ''' </summary>
    Function Cmd_Lbat(ByVal FN As String)

        Dim s As String
        Dim ss() As String
        Dim reader As StreamReader
        Dim gotoCount As Integer

        '起動
        If Dir(FN) <> "" Then

            reader = New StreamReader(FN, System.Text.Encoding.Default)

            ' The working drive and folder are set to the batch file's own folder, so relative
            ' paths inside it resolve there. A batch named without a folder is in the current one.
            If Mid(FN, 2, 1) = ":" Then ChDrive(FN)
            If Div_D_F_D(FN) <> "" Then ChDir(Div_D_F_D(FN))

            mode_Lbat = True

            Do
                s = reader.ReadLine()

                ' Split2 runs on every line, but ss(0) is only used while searching for a label.
                ss = Split2(s, 2)
                ' At end of file s is Nothing, which VB compares equal to "", so that last pass
                ' runs nothing before the loop test ends it.
                If s <> "" Then
                    Select Case mode_Goto
                        Case False
                            GoNext(s, True)

                            ' The line just run started a jump. The file is read again from the
                            ' top, through its open stream, so the label can be searched for even
                            ' when its path was relative to the folder left above.
                            If mode_Goto = True Then
                                gotoCount += 1

                                ' gotoCount is not reset when a label is found, so it limits the
                                ' total number of jumps in one run. With SetGOTO 10, the 11th jump
                                ' is cancelled and reading goes on from the current line.
                                If gotoCount > SetGOTO Then
                                    Goto_label = ""
                                    gotoCount = 0
                                    mode_Goto = False
                                    MessageDefs(0) = Format(SetGOTO)
                                    ShowAnswer("GOTO_LOOP", NgTone)    'GOTO処理が{0}回を超え異常終了しました

                                Else
                                    reader.BaseStream.Position = 0
                                    ' A fresh reader is needed because the old StreamReader has
                                    ' already buffered text past the position. Resetting Position
                                    ' alone would replay that buffer.
                                    reader = New StreamReader(reader.BaseStream, System.Text.Encoding.Default)

                                End If
                            End If

                        Case True
                            ' Upper-casing makes the label line case-insensitive: ":loop" matches
                            ' Goto_label "LOOP".
                            If (ss(0)).ToUpper = ":" & Goto_label Then

                                Goto_label = ""
                                mode_Goto = False
                            End If

                    End Select
                End If

            Loop Until s Is Nothing
            reader.Close()
            ' Clearing both flags at end of file keeps an unfinished jump from carrying into the
            ' next command.
            mode_Goto = False
            mode_Lbat = False

        Else
            MessageDefs(0) = FN
            ShowAnswer("LBAT_ERR", NgTone)         'Lbatに無いBatファイル[{0}]は指定できません

        End If

    End Function

    Public Sub Cmd_Echo(ByVal fnc As String)
        Dim arg() As String

        arg = Split2(fnc, 1)

        '表示
        If arg(0) <> "" Then
            WriteEchoFile(arg(0), arg(1))
            MessageDefs(0) = arg(0)
            MessageDefs(1) = arg(1)
            ShowAnswer("ECHO_ADD", OkTone)        'Echoに{0}[{1}]を登録しました
        Else
            ShowAnswer("ECHO_ERR", NgTone)        'Echoの登録方法が間違っています
        End If

    End Sub

    Sub WriteEchoFile(ByVal fnc1 As String, ByVal fnc2 As String)

        Dim fs As System.IO.FileStream
        Dim rd As System.IO.StreamWriter

        ' FileMode.Append creates the file if it is missing and writes at its end. Flush pushes
        ' the writer's buffer out before the underlying stream is closed directly.
        fs = New System.IO.FileStream(fnc1, IO.FileMode.Append)
        rd = New System.IO.StreamWriter(fs, System.Text.Encoding.Default)
        rd.WriteLine(fnc2)
        rd.Flush()
        fs.Close()

    End Sub

    Public Sub Cmd_Conv(ByVal fnc As String)
        Dim i As Long
        Dim arg() As String

        arg = Split2(fnc, 2)

        ' A non-empty third part means the key, the source and the target were all given; the
        ' source must be there, and a key that is not a number is out of range.
        If arg(2) <> "" AndAlso Dir(arg(1)) <> "" Then
            ShowAnswer("CONV_CHG", -1)                            'コンバートを行っています"
            ' A non-numeric key skips F_Conv and yields 1, so it is reported with the same
            ' out-of-range message.
            i = If(IsNumeric(arg(0)), F_Conv(arg(0), arg(1), arg(2)), 1)

            Select Case i
                Case 0
                    ShowAnswer("CONV_DONE", OkTone)                 'コンバートを行いました"
                Case 1
                    ShowAnswer("CONV_ERR1", NgTone)                 ' 数字が正しくありません(<=255)"

            End Select

        Else
            ShowAnswer("CONV_ERR2", NgTone)                         'コンバート元やコンバート先が指定されていません
        End If

    End Sub

    ''' <summary>
    ''' XORs every byte of fnc1 with N into fnc2, which is created or overwritten. Running it again
    ''' with the same N restores the original, since 0x41 Xor 32 = 0x61 and 0x61 Xor 32 = 0x41.
    ''' Outside 0..255 it returns 1 without opening either file.
    ''' </summary>
    Function F_Conv(ByVal N As Integer, ByVal fnc1 As String, ByVal fnc2 As String) As Integer

        Dim reader1, reader2 As FileStream
        Dim C As Byte

        If N < 256 And N > -1 Then
            reader1 = New FileStream(fnc1, FileMode.Open)
            reader2 = New FileStream(fnc2, FileMode.Create)
            Do Until reader1.Position = reader1.Length
                C = CType(reader1.ReadByte, Byte)
                C = C Xor N
                reader2.WriteByte(C)
            Loop

            reader2.Close()
            reader1.Close()

            F_Conv = 0
        Else
            F_Conv = 1
        End If


    End Function

    Sub Cmd_Set(ByVal fnc As String, ByVal fnc2 As String)

        Dim s As String
        Dim rc As Integer
        Dim bFlg As Boolean
        Dim arg() As String

        ' fnc is the setting key and fnc2 is its value. Most cases update the in-memory value
        ' first and then persist it through Wini under the section shown.
        Select Case fnc

            Case "CLIP"
                Clipboard.SetDataObject(fnc2)   'クリップボードへのコピー
                ShowAnswer("SET_CLIP", OkTone)            '　クリップボードにコピーしました

            Case "0" To "9"
                ' Val turns the key into the SetD index. An empty fnc2 also compares equal to
                ' Nothing, so it is reported as unset.
                SetD(Val(fnc)) = fnc2
                Wini("SET", Format(Val(fnc)), fnc2, MSini)
                MessageDefs(1) = fnc
                If fnc2 = Nothing Then
                    ShowAnswer("SET_0-9-DEL", OkTone)         '設定{0}を未設定にしました
                Else
                    ShowAnswer("SET_0-9", OkTone)             '設定{0}を変更しました
                End If

            Case "RND"
                ' set_data assigns through ByRef and returns False on failure, so nothing is saved
                ' then. Val("2.5") gives 2.5, which CInt rounds to 2.
                If set_data(SetRND, Val(fnc2)) = True Then
                    Wini("SET", "RND", Format(SetRND), MSini)
                    ShowAnswer("SET_RND", OkTone)             '数字の表示方法を変更しました
                End If

            Case "POSTYPE"
                ' The raw string goes to set_data, so a non-numeric value such as "abc" is
                ' rejected instead of becoming 0.
                If set_data(PosType, fnc2) = True Then
                    Wini("SYSTEM", "POSTYPE", Format(PosType), MSini)
                    Call Save_XY()
                    ShowAnswer("SET_POSTYPE", OkTone)         'Ｘ・Y値の位置設定方法を変更しました
                End If

            Case "FIG"
                If set_data(SetFIG, Val(fnc2)) = True Then
                    Wini("SET", "FIG", Format(SetFIG), MSini)
                    ShowAnswer("SET_FIG", OkTone)             '表示桁数を変更しました
                End If

            Case "FPU"
                If set_data(FunctionKeyModifier, Val(fnc2)) = True Then
                    Wini("SET", "FPU", Format(FunctionKeyModifier), MSini)
                    ShowAnswer("SET_FPU", OkTone)            '表示小数点を変更しました
                End If

            Case "GOTO"
                If set_data(SetGOTO, Val(fnc2)) = True Then
                    Wini("SET", "GOTO", Format(SetGOTO), MSini)
                    ShowAnswer("SET_GOTO", OkTone)           '最大GOTO処理回数を変更しました
                End If

            Case "F01" To "F15"
                MessageDefs(1) = UCase(fnc)
                If fnc2 = "/?" Then
                    ' The last two characters give the key number: "F07" gives 7, which is index 6
                    ' in FunctionKeyCommands.
                    s = FunctionKeyCommands(Val(Right(fnc, 2)) - 1)
                    If s = Nothing Then
                        ShowAnswer("SET_F01-15-NONE", NgTone)       '{0}には、コマンドは設定されていません
                    Else
                        MessageDefs(2) = s
                        ShowAnswer("SET_F01-15-VIEW", OkTone)       '{0}には、{1}が設定されています

                    End If

                Else
                    FunctionKeyCommands(Val(Right(fnc, 2)) - 1) = fnc2
                    Wini("FNC", UCase(fnc), fnc2, MSini)

                    If fnc2 = Nothing Then
                        ShowAnswer("SET_F01-15-DEL", OkTone)         '{0}　を未設定にしました
                    Else
                        ShowAnswer("SET_F01-15", OkTone)             '　{0}　を変更しました
                    End If

                End If

            Case "CLIPFLG"
                ' Any value other than ON, in any case, turns the flag off.
                If UCase(fnc2) = "ON" Then
                    ClipFlg = 1
                    ShowAnswer("SET_CLIPFLG-ON", OkTone)        '　クリップボードの直前状態で起動するように設定しました
                Else
                    ClipFlg = 0
                    ShowAnswer("SET_CLIPFLG-OFF", OkTone)       '　解除しました";
                End If
                Wini("SET", "CLIPFLG", Format(ClipFlg), MSini)
                UpdateTitle()

            Case "TIMER", "TIMER1"
                arg = Split2(fnc2, 1)
                bFlg = False
                ' TIMER1 differs from TIMER only in passing True to MarkTimer. The result 0 means
                ' removed, 1 added and 2 a bad format.
                If fnc = "TIMER1" Then bFlg = True

                rc = MarkTimer(arg(0), arg(1), bFlg)

                MessageDefs(0) = arg(0)
                MessageDefs(1) = arg(1)

                Select Case rc
                    Case 0
                        ShowAnswer("SET_TIMER-DEL", OkTone)     '{0}を{1}から解除しました
                    Case 1
                        ShowAnswer("SET_TIMER-ADD", OkTone)     '{0}を{1}に登録しました";
                    Case 2
                        ShowAnswer("SET_TIMER-ERR", NgTone)     '定時起動の書式が間違っています";
                End Select

            Case "SKIN"
                ' The skin name is only saved here. An empty value is stored and reported as
                ' removal.
                Wini("SYSTEM", "SKIN", fnc2, MSini)
                If fnc2 <> "" Then
                    ShowAnswer("SET_SKIN-ON", OkTone)           '　スキンに　[{0}]を登録しました
                Else
                    ShowAnswer("SET_SKIN-OFF", OkTone)          '　スキンを解除しました
                End If


            Case "MOVE"
                ' Only "OFF", in any case, disables moving; any other value enables it.
                If UCase(fnc2) = "OFF" Then
                    WndMove = 0
                    Call Cmd_Write()
                    ShowAnswer("SET_MOVE-OFF", OkTone)       '　プリセット移動を解除しました
                Else
                    WndMove = 1
                    ShowAnswer("SET_MOVE-ON", OkTone)        '　プリセット移動を可能にしました
                End If
                Wini("SET", "MOVE", Format(WndMove), MSini)

            Case "PIECE"
                If UCase(fnc2) = "OFF" Then
                    AddPiece = 0
                    Call Cmd_Write()
                    ShowAnswer("SET_PIECE-OFF", OkTone)      '　マイピース追加を解除しました
                Else
                    AddPiece = 1
                    ShowAnswer("SET_PIECE-ON", OkTone)      '　マイピース追加を可にしました
                End If
                Wini("SET", "PIECE", Format(AddPiece), MSini)

            Case "TOPMOST"
                If UCase(fnc2) = "ON" Then
                    Form1.TopMost = True
                    ShowAnswer("SET_TOPMOST-ON", OkTone)   '　最前面に表示するように設定しました
                Else
                    Form1.TopMost = False
                    ShowAnswer("SET_TOPMOST-OFF", OkTone)  '　最前面表示を解除しました
                End If
                ' CInt(True) is -1 in VB, so Math.Abs stores 1 for on and 0 for off.
                Wini("SET", "TOPMOST", Format(Math.Abs(CInt(Form1.TopMost))), MSini)

        End Select

    End Sub

    ''' <summary>
    ''' CInt on the Object throws for non-numeric text or values outside Integer, such as
    ''' 3000000000. The catch reports this and leaves var unchanged.
    ''' </summary>
    Function set_data(ByRef var As Integer, ByVal data As Object) As Boolean
        Try
            var = CInt(data)
            Return True
        Catch
            ShowAnswer("内部処理の許容範囲を超えましたので設定されませんでした", NgTone)
            Return False
        End Try
    End Function

End Module

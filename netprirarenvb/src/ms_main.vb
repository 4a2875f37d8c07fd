Option Strict Off
Option Explicit On
Module ms_main
    ''' <summary>
    ''' Piece.init runs at startup only when AddPiece is 1, and Piece.Finish runs on exit in
    ''' MainEnd.
    ''' </summary>
    Public Piece As New ms_piece
    ''' <summary>
    ''' Read from SET/PIECE by Load_Other inside Start, which is why Main tests it only after Start
    ''' has returned.
    ''' </summary>
    Public AddPiece As Integer
    Public Form1 As Form1_0
    Public Form2 As New Form2_0
    Public MainFormHeight As Integer
    ''' <summary>
    ''' Slots 0 to 9 are what Conv_MSG puts in for #A to #J; code fills them just before showing a
    ''' message, as Start and the SET branch of GoNext do.
    ''' </summary>
    Public MessageDefs(9) As String
    ''' <summary>
    ''' User values 0 to 9 from the SET section; $0 to $9 in Conv_S and #0 to #9 in Conv_MSG both
    ''' read them.
    ''' </summary>
    Public SetD(9) As String
    ''' <summary>
    ''' Command text for F1 to F15 (index 0 is F1), loaded from FNC keys F01 to F15 and run by
    ''' CheckFunctionKeys.
    ''' </summary>
    Public FunctionKeyCommands(14) As String
    ''' <summary>
    ''' Slot 1 holds the newest command, and GoNext moves older ones up to slot 19; no shown code
    ''' writes slot 0.
    ''' </summary>
    Public CommandHistory(19) As String
    ''' <summary>
    ''' Counts the unused slot 0, so the history loops stop at MaxHis - 1 = 19.
    ''' </summary>
    Public Const MaxHis As Integer = 20
    Public NowHis As Integer
    ''' <summary>
    ''' Maps an alias name to its command text; Load_Bat rebuilds it from the BAT section and
    ''' RunBatch looks names up here.
    ''' </summary>
    Public BatchCollection As Collection
    ''' <summary>
    ''' TryExpandTextList puts each entry in place of "{}" in turn; HandleDragDrop replaces the
    ''' whole list when several files are dropped.
    ''' </summary>
    Public TextList As New ArrayList
    ''' <summary>
    ''' True while TryExpandTextList is looping, so a nested "{}" command is refused rather than
    ''' expanded again.
    ''' </summary>
    Public TextListExec As Boolean
    Public ConvText As String
    Public LinkListening As Integer
    Private MaxBat As Integer

    Public AnswerType As Integer
    Public Ans_Msg As String
    Public Ans_Bool As Integer
    Public OkTone As Integer
    Public NgTone As Integer

    ''' <summary>
    ''' 1 in direct mode (/DIRECT), which lets GoNext hand an unknown word to FileExec; the title
    ''' also shows it as "D".
    ''' </summary>
    Private Direct As Integer
    ''' <summary>
    ''' 1 while RunBatch runs an alias's text, so an unknown word inside an alias also falls through
    ''' to FileExec.
    ''' </summary>
    Private KD As Integer
    ''' <summary>
    ''' One latch per function key: it is set when the key is first seen down and cleared when the
    ''' key is up, so holding a key runs its command once.
    ''' </summary>
    Private FncSt(14) As Byte
    ''' <summary>
    ''' Arguments typed after an alias name; RunBatch appends them to the alias text, and GoNext
    ''' clears them after every dispatch.
    ''' </summary>
    Private BatOpt As String
    ''' <summary>
    ''' Options given to LBAT, returned by $L in Conv_S.
    ''' </summary>
    Private LbatOpt As String
    ''' <summary>
    ''' 1 makes Save_XY and Load_XY store the window's bottom-centre point instead of its top-left
    ''' corner.
    ''' </summary>
    Public PosType As Integer
    Public Skin_Data As SKIN_DT
    Public Skin_FN As String
    Public ClipFlg As Byte
    Public Ver As String
    Public De_Bug As Integer
    Public Cmd_Now As String
    Public MSini As String
    Public MSGini As String
    Public LinkListFileName As String
    Public Tmr_C As String
    Public WndMove As Byte
    ''' <summary>
    ''' 1 while a hot key is registered under id 1000, so Set_HotKey knows to unregister it first.
    ''' </summary>
    Public HotKeyD As Byte

    Declare Function SetDllDirectory Lib "kernel32" Alias "SetDllDirectoryA" (ByVal lpPathName As String) As Integer
    Declare Function GetAsyncKeyState Lib "User32" (ByVal vKey As Integer) As Short
    Declare Function RegisterHotKey Lib "User32" (ByVal hWnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As Integer, ByVal vk As Integer) As Integer
    Declare Function UnregisterHotKey Lib "User32" (ByVal hWnd As IntPtr, ByVal id As Integer) As Integer
    Declare Function SendMessage Lib "User32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    '------------------------------------------------------------------------------------------------------------------文字操作
    Public Sub Wini(ByVal SecN As String, ByVal KeyN As String, ByVal txt As String, ByVal FN As String)
        IniFile.Wini(SecN, KeyN, txt, FN)
    End Sub
    ''' <summary>
    ''' The result is text; callers that assign it to numeric fields, such as PosType and De_Bug,
    ''' rely on Option Strict Off to convert it, so a non-numeric value raises an error at that
    ''' assignment.
    ''' </summary>
    Public Function Gini(ByVal SecN As String, ByVal KeyN As String, ByVal DefTxt As String, ByVal FN As String) As String
        Return IniFile.Gini(SecN, KeyN, DefTxt, FN)
    End Function
    '------------------------------------------------------------------------------------------------------------------主処理
    <STAThread()> _
    Public Sub Main(ByVal CmdArgs() As String)
        MSini = ""
        Dim Cmd, av As String
        Dim yy As Integer
        Try
            SetDllDirectory("")
        Catch ex As Exception
        End Try
        Randomize()
        LinkListening = 0
        NowHis = 0
        OkTone = 3
        NgTone = 5
        AnswerType = -1
        Direct = 0
        ' With no arguments Cmd stays Nothing, which VB treats as equal to "" in the two tests
        ' below.
        If CmdArgs.Length <> 0 Then Cmd = CmdArgs(0)
        yy = System.Diagnostics.FileVersionInfo.GetVersionInfo( _
            System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart
        Ver = yy.ToString
        Ver = Ver & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo( _
            System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart.ToString
        ' A settings name without a backslash is taken relative to the executable's folder, and a
        ' name with one is used as given. For example, argument "A.INI" gives <exe folder>\A.INI,
        ' and no argument gives <exe folder>\M_SYSTEM.INI.
        If InStr(Cmd, "\") = 0 Then MSini = Div_D_F_D(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\"
        If Cmd = "" Then MSini = Div_D_F_D(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\M_SYSTEM.INI"
        MSini = MSini & Cmd
        ' The link list, message and skin files are named after the settings file, so each
        ' settings file has its own set.
        LinkListFileName = Div_F_K(MSini) & ".LKD"
        MSGini = Div_F_K(MSini) & ".MSG"
        Skin_FN = Div_F_K(MSini) & ".SKN"
        '##################################################################################################初期設定
        PosType = Gini("SYSTEM", "PosType", "0", MSini)
        av = Gini("SYSTEM", "SKIN", "", MSini)
        ' Ver_Chk has to come after the MSini and MSGini assignments because it reads and writes
        ' the stored version there.
        Ver_Chk()
        MSG_Make()
        ' The skinned form is used only when the OS major version is at least 5 and Sch_Skin
        ' accepts the stored skin name; otherwise the plain form is created and positioned from
        ' PX/PY by Load_XY.
        If Environment.OSVersion.Version.Major >= 5 And Sch_Skin(av) = 1 Then
            Form1 = New Form1_2()
            Cmd_Skin(av, 1)
        Else
            Form1 = New Form1_1()
            MainFormHeight = Form1.Height
            Load_XY()
        End If
        SetTitle(Form1, False)
        Form1.setTaskTray()
        Form1.udpc.LL_Make()
        De_Bug = Gini("SYSTEM", "DEBUG", "0", MSini)
        AnswerType = -2
        WndMove = 1
        ' In debug mode 1 no global hot key is registered.
        If De_Bug <> 1 Then Load_HotKey()
        Form1.Show()
        Start()
        ' This has to come after Start, because Load_All inside Start sets AddPiece from the
        ' settings file.
        If AddPiece = 1 Then Piece.init()
        ' Runs the message loop without a main form, so closing a window does not end the program;
        ' MainEnd calls Application.Exit to stop it.
        System.Windows.Forms.Application.Run()
    End Sub
    Public Function Start()
        ' Settings load before UpdateTitle so that the title shows the loaded ClipFlg.
        Load_All()
        UpdateTitle()
        Form1.Timer1.Enabled = True
        ' Runs the alias named AUTOEXEC if the BAT section has one; if it is absent, RunBatch
        ' returns 0 and no message is shown.
        RunBatch("AUTOEXEC")
        ' Fills the slots that Conv_MSG puts in for #A and #B.
        MessageDefs(0) = App.ProductName()
        MessageDefs(1) = Ver
        ShowAnswer("SYSTEM_START", OkTone)
    End Function
    '------------------------------------------------------------------------------------------------------------------メインルーチン
    Public Function GoNext(ByVal Cmd_All As String, Optional ByVal NoHistory As Boolean = False)
        Dim Opt_Array() As String
        Dim xx, yy As Integer
        Dim AAA(), TOP_Cmd As String
        Dim chk As Long
        If Cmd_All <> "" Then
            If NoHistory = False Then
                ' Shifts entries up one slot and drops slot 19, so the new line lands in slot 1.
                For yy = MaxHis - 1 To 2 Step -1
                    CommandHistory(yy) = CommandHistory(yy - 1)
                Next
                CommandHistory(1) = Cmd_All
            End If
            Cmd_Now = Cmd_All
            ' $ codes expand before %VAR%, so text brought in by $V or $? can itself hold %NAME%
            ' and still be expanded.
            Cmd_All = Conv_S(Cmd_All)
            Cmd_All = Conv_Env(Cmd_All)
            ' Splits at the first unquoted space into the command word and the rest; Opt_Array(1)
            ' is empty when no argument follows.
            Opt_Array = Split2(Cmd_All, 1)
            TOP_Cmd = UCase(Opt_Array(0))
            ' When the line holds "{}", TryExpandTextList has already run it once per list entry,
            ' and nothing more is done here.
            If TryExpandTextList(Cmd_All, TOP_Cmd) = False Then
                Select Case TOP_Cmd
                    Case "CLS"  '########################################################################################基本Grph
                        Cmd_Grph("CLS")
                    Case "ANS"
                        Cmd_Ans(Opt_Array(1))
                    Case "WRITE"
                        Cmd_Write()
                    Case "MBOX"
                        Cmd_Mbox(Opt_Array(1))
                    Case "KABE"
                        Cmd_Kabe(Opt_Array(1))
                    Case "SS"
                        Cmd_SS(Opt_Array(1))
                    Case "SMALL"
                        Cmd_Grph("SMALL")
                    Case "HIDE"
                        Cmd_Grph("HIDE")
                    Case "SHOW"
                        Cmd_Grph("SHOW")
                    Case "SKIN"
                        Cmd_Skin(Opt_Array(1), 1)
                    Case "COPY", "MOVE", "RENAME", "DEL", "MD", "CD", "CHDRIVE"   '########################################基本SHFO
                        Cmd_SHFO(Cmd_All)
                    Case "SH"
                        Cmd_Shell("SH", Opt_Array(1))
                    Case "SUDO"
                        Cmd_Shell("SUDO", Opt_Array(1))
                    Case "PROPERTY"
                        Cmd_Prop(Opt_Array(1))
                    Case ".", "EXIT"    '############################################################################基本Shel

                        Cmd_Exit(Opt_Array(1))
                    Case ".R"
                        Cmd_Shell(".R", "")
                    Case "RESET", "SHUTDOWN", "LOGOFF", "EWE"                       '####################################基本
                        Cmd_Power(Cmd_All)
                    Case "SUSPEND"                  '########################################################################EX-Shell
                        Cmd_Suspend(Opt_Array(1))
                    Case "WHICH"
                        Cmd_Which(Opt_Array(1))
                    Case "SEARCH"
                        Cmd_Search(Opt_Array(1))
                    Case "INI"  '########################################################################################EX-Shel?
                        IniReadWrite(Opt_Array(1))
                    Case "LHA"
                        Lha32(Opt_Array(1))
                    Case "ECHO" '########################################################################################基本Cmd
                        Cmd_Echo(Opt_Array(1))
                    Case "CONV"
                        Cmd_Conv(Opt_Array(1))
                    Case "LINK" '########################################################################################基本UDP
                        Form1.udpc.Link(Opt_Array(1))
                    Case "WOL"
                        Form1.udpc.Cmd_Wol(Opt_Array(1))
                    Case "BEEP" '########################################################################################装飾Media
                        Cmd_Media("BEEP", "")
                    Case "CDDA"
                        Cmd_Media("CDDA", Opt_Array(1))
                    Case "WAVEPLAY"
                        Cmd_Media("WAVE", Opt_Array(1))
                    Case "MCI"
                        Cmd_MCI(Opt_Array(1))
                    Case "REM", ";"
                    Case "LBAT"
                        ' LBAT takes a file name followed by options; the options are kept in
                        ' LbatOpt for $L.
                        AAA = Split2(Opt_Array(1), 1)
                        LbatOpt = AAA(1)
                        Cmd_Lbat(C34Chk(AAA(0), 0))
                    Case "GOTO"
                        ' GOTO has an effect only while mode_Lbat is set and a label is given;
                        ' otherwise it does nothing and shows no message.
                        If mode_Lbat Then
                            Goto_label = Opt_Array(1).ToUpper
                            If Goto_label <> "" Then
                                mode_Goto = True
                            End If
                        End If
                    ' Direct mode lets unknown words be opened as files; see the Case Else branch
                    ' below.
                    Case "/DIRECT", "/D"
                        Direct = 1
                        UpdateTitle()
                        ShowAnswer("MODE_DIRECT", OkTone)
                    Case "/NORMAL", "/N"    '########################################################################ANS
                        Direct = 0
                        UpdateTitle()
                        ShowAnswer("MODE_NORMAL", OkTone)
                    Case "WAIT" '########################################################################################装飾cmd
                        Cmd_Wait(Opt_Array(1))
                    Case "IF"
                        Cmd_IF(Opt_Array(1))
                    Case "ALIAS"
                        Cmd_Bat(Opt_Array(1))
                    Case "VER"  '########################################################################################その他
                        Cmd_Ver()
                    Case "CALCRPN"
                        Cmd_calcRPN(Opt_Array(1))
                    Case "MORISOBA"
                        Cmd_Morisoba(Opt_Array(1))
                    Case "CONVTEXT" '########################################################################################TextList
                        Cmd_Convtext(Opt_Array(1))
                    Case "TEXTLIST"
                        Cmd_Textlist(Opt_Array(1))
                    Case "SET"  '########################################################################################Set系
                        Dim opt_setA() As String
                        opt_setA = Split2(Opt_Array(1), 1)
                        ' A SET with a value stores that value in MessageDefs(0) first, so the
                        ' follow-up message can show it as #A. An unknown name replaces it with
                        ' the name for SET_ERR1. Example: "SET 3 hello" calls Cmd_Set("3",
                        ' "hello").
                        If opt_setA(1) <> "" Then
                            MessageDefs(0) = opt_setA(1)
                            Select Case UCase(opt_setA(0))
                                Case "LINKIP", "LINKPORT", "MYPORT"
                                    Form1.udpc.Cmd_Set_Link(UCase(opt_setA(0)), opt_setA(1))
                                Case "LL"
                                    Form1.udpc.AddToLinkList(opt_setA(1))
                                Case "CLIP"
                                    Cmd_Set("CLIP", opt_setA(1))
                                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                                    Cmd_Set(opt_setA(0), opt_setA(1))
                                Case "RND"
                                    Cmd_Set("RND", opt_setA(1))
                                Case "FIG"
                                    Cmd_Set("FIG", opt_setA(1))
                                Case "FPU"
                                    Cmd_Set("FPU", opt_setA(1))
                                Case "GOTO"
                                    Cmd_Set("GOTO", opt_setA(1))
                                Case "F01", "F02", "F03", "F04", "F05", "F06", "F07", "F08", "F09", "F10", "F11", "F12", "F13", "F14", "F15"
                                    Cmd_Set(UCase(opt_setA(0)), opt_setA(1))
                                Case "TIMER"
                                    Cmd_Set("TIMER", opt_setA(1))
                                Case "TIMER1"
                                    Cmd_Set("TIMER1", opt_setA(1))
                                Case "CLIPFLG"
                                    Cmd_Set("CLIPFLG", opt_setA(1))
                                Case "ACTIVEKEY"
                                    Set_HotKey(opt_setA(1))
                                Case "POSTYPE"
                                    Cmd_Set("POSTYPE", opt_setA(1))
                                Case "SKIN"
                                    Cmd_Set("SKIN", opt_setA(1))
                                Case "MOVE"
                                    Cmd_Set("MOVE", opt_setA(1))
                                Case "PIECE"
                                    Cmd_Set("PIECE", opt_setA(1))
                                Case "TOPMOST"
                                    Cmd_Set("TOPMOST", opt_setA(1))
                                Case Else
                                    MessageDefs(0) = UCase(opt_setA(0))
                                    ShowAnswer("SET_ERR1", NgTone)
                            End Select
                        Else
                            Select Case UCase(opt_setA(0))
                                Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                                    Cmd_Set(opt_setA(0), Nothing)
                                Case "F01", "F02", "F03", "F04", "F05", "F06", "F07", "F08", "F09", "F10", "F11", "F12", "F13", "F14", "F15"
                                    Cmd_Set(UCase(opt_setA(0)), Nothing)
                                Case "SKIN"
                                    Cmd_Set("SKIN", "")
                                Case Else
                                    ShowAnswer("SET_ERR2", NgTone)
                            End Select
                        End If
                    Case Else   '########################################################################################そ##の##他
                        Dim AA2 As String
                        ' Words starting with ":" or ";" are ignored without an error message.
                        AA2 = Left(Opt_Array(0), 1)
                        Select Case AA2
                            Case ":"
                            Case ";"
                            Case Else
                                ' Example: with alias ED set to "SH notepad", typing "ED a.txt"
                                ' runs "SH notepad a.txt" through RunBatch; if no alias ED exists,
                                ' RunBatch returns 0.
                                BatOpt = Opt_Array(1)
                                xx = RunBatch(UCase(Opt_Array(0)))
                                ' Only in direct mode or inside an alias is the whole line handed
                                ' to FileExec. A result above 31 counts as success; anything else
                                ' leaves xx at 0 and shows ELSE_ERR.
                                If (Direct = 1 Or KD = 1) And xx = 0 Then
                                    chk = FileExec(Cmd_All)
                                    If chk > 31 Then
                                        xx = chk
                                    End If
                                End If
                                If xx = 0 Then ShowAnswer("ELSE_ERR", NgTone)
                        End Select
                End Select
                ' Cleared after every dispatch so that arguments from one alias call never reach
                ' the next command.
                BatOpt = ""
            End If
        End If
    End Function
    '------------------------------------------------------------------------------------------------------------------終了処理
    Public Sub MainEnd()
        ' Hot key id 1000 (&H3E8) is the same id that Load_HotKey and Set_HotKey register.
        Piece.Finish()
        Dim b As Integer
        b = UnregisterHotKey(Form1.Handle, 1000)
        Form2.Close()
        ' Form1 is closed here only when its Tag is nonzero; Application.Exit then ends the loop
        ' started in Main.
        If Form1.Tag <> 0 Then Form1.Close()
        System.Windows.Forms.Application.Exit()
    End Sub
    '------------------------------------------------------------------------------------------------------------------Textリスト変換
    Public Function TryExpandTextList(ByVal fnc As String, ByVal Cmd As String) As Boolean
        Dim alR As Boolean = False
        Dim cnt As String
        Select Case Cmd
            ' ALIAS, TEXTLIST and SET lines are never expanded, so "{}" can be stored in an alias
            ' or setting and expanded later when it is used.
            Case "ALIAS", "TEXTLIST", "SET"
            Case Else
                ' Only the first "{}" is replaced. Example: with TextList holding a.txt and b.txt,
                ' "DEL {}" runs "DEL a.txt" and then "DEL b.txt", and neither is added to history.
                Dim xx As Integer = InStr(fnc, "{}")
                If xx <> 0 Then
                    ' A "{}" line reached while a list is already being expanded, such as through
                    ' an alias, is refused with TEXTLIST_DUPLI.
                    If TextListExec = False Then
                        TextListExec = True
                        Dim cr2 As String
                        For Each cr2 In TextList
                            cnt = Left(fnc, xx - 1) & cr2 & Mid(fnc, xx + 2)
                            GoNext(cnt, True)
                        Next
                        TextListExec = False
                    Else
                        ShowAnswer("TEXTLIST_DUPLI", NgTone)
                    End If
                    alR = True
                End If
        End Select
        Return (alR)
    End Function
    '------------------------------------------------------------------------------------------------------------------変換系
    Public SetGOTO As Integer
    Public SetRND As Integer
    Public SetFIG As Integer
    Public FunctionKeyModifier As Integer
    ''' <summary>
    ''' Replaces each two-character $ code with its value, scanning left to right. The letter after
    ''' $ is case-insensitive, and replacement text is not scanned again. "$$" gives "$", an unknown
    ''' code such as "$Q" gives just "Q", and a "$" at the very end is dropped.
    ''' </summary>
    Public Function Conv_S(ByVal fnc As String) As String
        Dim max, xx, chk, yy, zz As Integer
        Dim chk1, chk2, bb As String
        max = Len(fnc)
        For xx = 1 To max
            chk1 = Mid(fnc, xx, 1)
            chk2 = UCase(chk1)
            ' chk is 1 right after an unescaped $, so the next character is read as a code instead
            ' of being copied.
            If chk2 = "$" And chk = 0 Then
                chk = 1
            Else
                If chk = 1 Then
                    chk = 0
                    ' Codes by character: N newline, $ dollar, 0 to 9 SetD slots, A app folder, C
                    ' current folder, Y year, M and D two-digit month and day, V clipboard text, R
                    ' random number, ? input box, @ and ` the last answer text and flag, W and S
                    ' from GDN, L LBAT options, X ConvText, T uptime.
                    Select Case Asc(chk2)
                        Case 78
                            chk1 = vbCrLf
                        Case 36
                            chk1 = "$"
                        Case 48 To 57
                            chk1 = SetD(Val(chk1))
                        Case 65
                            chk1 = App.Path()
                        Case 67
                            chk1 = CurDir()
                        Case 89
                            chk1 = Format(Year(Today), "")
                        Case 68
                            chk1 = Right("0" & Format(Day(Today), ""), 2)
                        Case 77
                            chk1 = Right("0" & Format(Month(Today), ""), 2)
                        Case 86
                            chk1 = System.Windows.Forms.Clipboard.GetDataObject()?.GetData(GetType(String))
                        Case 82
                            ' Gives a number from 1 to SetRND, zero-padded to SetFIG digits.
                            ' Example: SetRND 100, SetFIG 3 and Rnd 0.042 give Int(4.2)+1 = 5,
                            ' shown as "005". SetRND 0 always gives 1. A longer number keeps only
                            ' its last SetFIG digits, so 100 with SetFIG 2 shows "00".
                            chk1 = Format(Int(Rnd() * SetRND) + 1)
                            If SetFIG = 0 Then Exit Select
                            chk1 = Right(New String("0"c, SetFIG) & chk1, SetFIG)
                        Case 63
                            ' The prompt comes from SYSTEM/INPUT in the message file after # codes
                            ' are expanded; a cancelled box gives an empty string.
                            chk1 = InputBox(Conv_MSG(Gini("SYSTEM", "INPUT", "入力して下さい", MSGini)))
                        Case 64
                            chk1 = Ans_Msg
                        Case 96
                            chk1 = Ans_Bool
                        Case 87
                            chk1 = GDN("WIN")
                        Case 83
                            chk1 = GDN("SYS")
                        Case 76
                            chk1 = LbatOpt
                        Case 88
                            chk1 = ConvText
                        Case 84
                            chk1 = ""
                            ' The tick count runs on past Integer.MaxValue as an unsigned count.
                            yy = (Environment.TickCount And &HFFFFFFFFL) \ 1000
                            ' Splits the seconds into days, hours, minutes and seconds and leaves
                            ' out leading units that are zero. For example, 90061 seconds gives
                            ' "1日と1時間1分1秒" and 61 gives "1分1秒".
                            zz = yy \ 86400
                            If zz > 0 Then
                                chk1 &= Format(zz) & "日と"
                                yy -= zz * 86400
                            End If
                            zz = yy \ 3600
                            If zz > 0 Then
                                chk1 &= Format(zz) & "時間"
                                yy -= zz * 3600
                            End If
                            zz = yy \ 60
                            If zz > 0 Then
                                chk1 &= Format(zz) & "分"
                                yy -= zz * 60
                            End If
                            chk1 &= Format(yy) & "秒"
                    End Select
                End If
                ' Only a plain character or a finished code reaches here, so the $ itself is never
                ' copied.
                bb = bb & chk1
            End If
        Next
        Return (bb)
    End Function
    ''' <summary>
    ''' Replaces each %NAME% with the value of that environment variable; an unset name gives empty
    ''' text. Each pass searches again from the start of the already changed string, and an unpaired
    ''' % ends the scan, leaving the rest as it stands. Example: "%TEMP%\x.txt" with TEMP set to
    ''' C:\T gives "C:\T\x.txt", and "100%" stays "100%".
    ''' </summary>
    Public Function Conv_Env(ByVal fnc As String) As String
        Dim chk1, chk2 As Integer
        Dim AA As String
        Dim chk4 As String
        chk1 = InStr(fnc, "%")
        While chk1 <> 0
            chk2 = InStr(chk1 + 1, fnc, "%")
            If chk2 <> 0 Then
                chk4 = Mid(fnc, chk1 + 1, chk2 - chk1 - 1)
                AA = System.Environment.GetEnvironmentVariable(chk4)
                fnc = Left(fnc, chk1 - 1) & AA & Mid(fnc, chk2 + 1)
            Else
                Return (fnc)
            End If
            chk1 = InStr(fnc, "%")
        End While
        Return (fnc)
    End Function
    ''' <summary>
    ''' Uses the same scan as Conv_S but with #. #A to #J take MessageDefs(0) to (9), #0 to #9 take
    ''' SetD, "##" gives "#", and any other character after # is kept without the #. Example: with
    ''' MessageDefs(0) set to "ON", "Set to #A" gives "Set to ON".
    ''' </summary>
    Public Function Conv_MSG(ByVal fnc As String) As String
        Dim max, xx, chk, aa As Integer
        Dim chk1, chk2, bb As String

        max = Len(fnc)

        For xx = 1 To max
            chk1 = Mid(fnc, xx, 1)
            chk2 = UCase(chk1)
            If chk2 = "#" And chk = 0 Then
                chk = 1
            Else
                If chk = 1 Then
                    chk = 0
                    aa = Asc(chk2)
                    Select Case aa
                        Case 65 To 74
                            ' A is character code 65, so #C gives MessageDefs(2).
                            chk1 = MessageDefs(Asc(chk2) - 65)
                        Case 48 To 57
                            chk1 = SetD(Val(chk2))
                    End Select
                End If
                bb = bb & chk1
            End If
        Next
        Return (bb)
    End Function


    ''' <summary>
    ''' Returns N+1 strings: the first N words, split at single spaces outside double quotes, and
    ''' the untouched rest in the last slot; quote marks stay in the words. Example: Split2("COPY
    ''' ""a b.txt"" c:\", 1) gives "COPY" and """a b.txt"" c:\". Empty input gives N+1 Nothing
    ''' entries.
    ''' </summary>
    Public Function Split2(ByVal fnc As String, ByVal N As Integer)
        Dim XX() As String
        Dim CC As String
        ReDim XX(N)
        If fnc = "" Then Return (XX)

        Dim chkC As Integer
        Dim Sheet As Integer
        Dim CRP As String

        CRP = Chr(34)
        ' chkC is -1 outside quotes and 1 inside; each double quote flips it, so a space between
        ' quotes stays in the current word.
        chkC = -1
        Sheet = 0

        Do Until Sheet = N
            CC = Left(fnc, 1)
            Select Case CC
                Case CRP
                    chkC = -chkC
            End Select

            ' Each space ends one word, so a second space in a row becomes the first character of
            ' the next word.
            If CC = " " And chkC = -1 Then
                fnc = Right(fnc, Len(fnc) - 1)
                Sheet = Sheet + 1
            Else
                XX(Sheet) = XX(Sheet) & CC
                fnc = Right(fnc, Len(fnc) - 1)
            End If
            ' If the text runs out early, the last slot gets empty text and any slots in between
            ' stay Nothing; Split2("X", 1) gives "X" and "".
            If fnc = "" Then Sheet = N
        Loop
        XX(Sheet) = fnc
        Return (XX)
    End Function
    ''' <summary>
    ''' Builds "&lt;product&gt; Ver&lt;version&gt; [xy]", where x is D in direct mode and y is C
    ''' when ClipFlg is 1, each "-" otherwise, with "*" added in debug mode. Example: "[D-]*" means
    ''' direct mode with debug on.
    ''' </summary>
    Public Function UpdateTitle()
        Dim AA As String
        Dim TitleText As String
        Dim BB(1) As String
        Dim xx As Integer
        If De_Bug = 1 Then
            AA = "*"
        Else
            AA = ""
        End If
        For xx = 0 To 1
            BB(xx) = "-"
        Next
        If Direct = 1 Then BB(0) = "D"
        If ClipFlg = 1 Then BB(1) = "C"

        TitleText = App.ProductName() & " Ver" & Ver & " ["
        For xx = 0 To 1
            TitleText = TitleText & BB(xx)
        Next
        Form1.Text = TitleText & "]" & AA
    End Function
    ''' <summary>
    ''' A single dropped file is pasted into the box, quoted when its path has a space. Several
    ''' files replace TextList for "{}" commands and paste nothing. Dropped text is pasted too, and
    ''' when both formats are present the text wins because it is read second.
    ''' </summary>
    Public Sub HandleDragDrop(ByVal e As System.Windows.Forms.DragEventArgs, ByRef Text1 As System.Windows.Forms.TextBox)
        Dim AA, aa2 As String
        Dim BB() As String
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            BB = e.Data.GetData(DataFormats.FileDrop)
            If BB.Length = 1 Then
                AA = BB(0)
                If InStr(AA, " ") <> 0 Then AA = """" & AA & """"
            Else
                TextList.Clear()
                For Each aa2 In BB
                    TextList.Add(aa2)
                Next
                ShowAnswer("TEXTLIST_DD", OkTone)
            End If
        End If
        If e.Data.GetDataPresent(DataFormats.Text) = True Then
            AA = e.Data.GetData(DataFormats.Text)
        End If
        If AA <> "" Then PasteByClip(AA, Text1.Handle)
        ' Focus returns to the box with nothing selected, and the form is activated, even when
        ' nothing was pasted.
        Text1.Focus()
        Text1.SelectionLength = 0
        Form1.Activate()
    End Sub
    ''' <summary>
    ''' Modifier flags and key code come straight from ACTIVEKEY-EX and ACTIVEKEY and go to
    ''' RegisterHotKey under id 1000 (&amp;H3E8); a key of 0 registers nothing and leaves HotKeyD
    ''' unset.
    ''' </summary>
    Public Sub Load_HotKey()
        Dim keys, ModKey, zz As Integer
        ModKey = Val(Gini("SET", "ACTIVEKEY-EX", "3", MSini))
        keys = Val(Gini("SET", "ACTIVEKEY", "36", MSini))
        If keys <> 0 Then zz = RegisterHotKey(Form1.Handle, &H3E8, ModKey, keys) : HotKeyD = 1
    End Sub
    ''' <summary>
    ''' Compares the version stored in the settings file with the running one, each scaled to
    ''' major*65536+minor; for example, 2.3 becomes 131075. On an upgrade it merges new default
    ''' messages into the message file through MSG_Add and shows a notice. A downgrade shows a
    ''' different notice, and a new file reports that it was created. Each of these cases stores the
    ''' running version.
    ''' </summary>
    Public Sub Ver_Chk()
        Dim chk1, chk2 As Integer
        Dim chk3 As Integer
        Dim AA As String
        ' Major and minor are numbers of their own, so 1.10 comes after 1.9; "0.10" gives 10.
        AA = Gini("SYSTEM", "Version", "0.10", MSini) & "."
        chk1 = Val(Split(AA, ".")(0)) * 65536 + Val(Split(AA, ".")(1))
        chk2 = Val(Split(Ver, ".")(0)) * 65536 + Val(Split(Ver, ".")(1))
        ' The value 10 is excluded here because it means no version was stored; the last test
        ' handles that case.
        If chk1 < chk2 And chk1 <> 10 Then
            MSG_Add(MSGini)
            AA = "バージョンアップありがとうございます" & vbCr
            AA = AA & "機能の追加や変更点があるので、" & vbCr
            AA = AA & "ドキュメントを良く読んでからのご利用をお勧めします"
            chk3 = MsgBox(AA, 64)
            Wini("SYSTEM", "Version", Ver, MSini)
        End If
        If chk1 > chk2 Then
            AA = "バージョンダウン悲しいです（；＿；" & vbCr
            AA = AA & "バグ取りや機能の追加があるので、" & vbCr
            AA = AA & "なるべく新しいバージョンのご利用をお勧めします"
            chk3 = MsgBox(AA, 64)
            Wini("SYSTEM", "Version", Ver, MSini)
        End If
        If chk1 = 10 Then
            chk3 = MsgBox(MSini & vbCr & "を新規作成しました", 64)
            Wini("SYSTEM", "Version", Ver, MSini)
        End If
    End Sub
    ''' <summary>
    ''' Copies DEF.MSG from the application folder only when the message file is missing, so edits
    ''' to an existing file are kept.
    ''' </summary>
    Public Sub MSG_Make()
        If Dir(MSGini) = "" Then FileCopy(P_Yen(App.Path) & "DEF.MSG", MSGini)
    End Sub
    ''' <summary>
    ''' For every key in every section of DEF.MSG, writes the default text into the user's message
    ''' file only where that key is empty, so customised messages survive an upgrade.
    ''' </summary>
    Public Function MSG_Add(ByVal UerMSG As String) As Integer
        Dim MSG_DF As String
        Dim DefMSG_Dat As String
        Dim UerMSG_Dat As String
        Dim Chk_Cnt As Integer

        Dim AA() As String
        Dim XX1, XX2 As Integer
        Dim BB() As String

        MSG_DF = P_Yen(App.Path) & "DEF.MSG"
        Chk_Cnt = 0

        AA = IniFile.GiniSec(MSG_DF)
        For XX1 = 0 To AA.Length - 1
            BB = IniFile.GiniKeyN(AA(XX1), MSG_DF)
            For XX2 = 0 To BB.Length - 1
                DefMSG_Dat = Gini(AA(XX1), BB(XX2), "", MSG_DF)
                UerMSG_Dat = Gini(AA(XX1), BB(XX2), "", UerMSG)
                If UerMSG_Dat = "" Then
                    Wini(AA(XX1), BB(XX2), DefMSG_Dat, UerMSG)
                    Chk_Cnt = Chk_Cnt + 1
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' For settings older than 34, reads the old WX/WY/WW keys. It falls back to the current form
    ''' values so that a missing key leaves the form where it is, saves the position in the PX/PY
    ''' form through Save_XY, and then clears WX and WY.
    ''' </summary>
    Public Sub Up_Chk(ByVal iniVer As Integer)
        If iniVer < 34 Then
            Form1.Left = CLng(Gini("SYSTEM", "WX", Format(Form1.Left, ""), MSini))
            Form1.Top = CLng(Gini("SYSTEM", "WY", Format(Form1.Top, ""), MSini))
            Form1.Width = CLng(Gini("SYSTEM", "WW", Format(Form1.Width, ""), MSini))
            Save_XY()
            Wini("SYSTEM", "WX", Nothing, MSini)
            Wini("SYSTEM", "WY", Nothing, MSini)
        End If
    End Sub
    ''' <summary>
    ''' With PosType 1 the stored point is the bottom centre: Left 100, Width 400, Top 50 and Height
    ''' 30 save PX 300 and PY 80. Any other PosType saves the top-left corner.
    ''' </summary>
    Public Sub Save_XY()
        Dim xx, yy As Integer
        xx = Form1.Left
        yy = Form1.Top
        Select Case PosType
            Case 1
                xx += Form1.Width \ 2
                yy = Form1.Bottom
        End Select
        Wini("SYSTEM", "PX", Format(xx, ""), MSini)
        Wini("SYSTEM", "PY", Format(yy, ""), MSini)
        Wini("SYSTEM", "WW", Format(Form1.Width, ""), MSini)
    End Sub
    ''' <summary>
    ''' Reverses Save_XY: with PosType 1, PX 300 and PY 80 on a 400 by 30 form give Left 100 and Top
    ''' 50.
    ''' </summary>
    Public Sub Load_XY()
        Dim xx, yy As Integer
        xx = Gini("SYSTEM", "PX", "0", MSini)
        yy = Gini("SYSTEM", "PY", "0", MSini)
        ' The width is restored first, and only when Form1.Tag is 1, because the centring below
        ' depends on it.
        If Form1.Tag = 1 Then Form1.Width = Gini("SYSTEM", "WW", Format(Form1.Width, ""), MSini)
        Select Case PosType
            Case 1
                xx -= Form1.Width \ 2
                yy -= Form1.Height
        End Select
        Form1.Left = xx
        Form1.Top = yy
    End Sub
    ''' <summary>
    ''' Clears the box and then appends, which leaves the caret after the text.
    ''' </summary>
    Public Function CB_Prn(ByVal fnc As String)
        Form1.TextBox1.Text = ""
        Form1.TextBox1.AppendText(fnc)
    End Function
    Public Sub Load_All()
        ' Nothing is loaded when the settings file does not exist, so the values set in Main and
        ' the fields' initial values stay in force.
        If Dir(MSini) <> "" Then
            Load_Fnc()
            Load_Num()
            Load_Rnd()
            Load_Other()
            Tmr_Read()
            Load_Bat()
            Load_His()
            Load_Clip()
            Load_WndMove()
        End If
    End Sub
    Public Sub Load_Fnc()
        Dim xx As Integer
        For xx = 0 To 14
            FunctionKeyCommands(xx) = Gini("FNC", "F" & Right("0" & Format(xx + 1, ""), 2), "", MSini)
        Next
        ' The default 6 is the mask CheckFunctionKeys builds for Ctrl+Alt (Shift 1, Ctrl 2, Alt
        ' 4).
        FunctionKeyModifier = Val(Gini("SET", "FPU", "6", MSini))
    End Sub
    Public Sub Load_Num()
        Dim xx As Integer
        For xx = 0 To 9
            SetD(xx) = Gini("SET", Format(xx, ""), "", MSini)
        Next
    End Sub
    Public Sub Load_Rnd()
        ' Each key defaults to the current value, so a missing key keeps what was there; before
        ' any load both values are 0.
        SetRND = Val(Gini("SET", "RND", Format(SetRND, ""), MSini))
        SetFIG = Val(Gini("SET", "FIG", Format(SetFIG, ""), MSini))
    End Sub
    Public Sub Load_Other()
        SetGOTO = Val(Gini("SET", "GOTO", "1000", MSini))
        AddPiece = CType(Val(Gini("SET", "PIECE", "0", MSini)), Integer)
    End Sub
    ''' <summary>
    ''' Rebuilds BatchCollection from scratch on every call, with each name in the BAT section as a
    ''' key; MaxBat ends at -1 when the section is empty.
    ''' </summary>
    Public Function Load_Bat()
        Dim xx As Integer
        Dim NM8() As String
        BatchCollection = New Microsoft.VisualBasic.Collection
        NM8 = IniFile.GiniKeyN2("BAT", MSini)
        MaxBat = NM8.Length - 1
        If MaxBat > -1 Then
            For xx = 0 To MaxBat
                BatchCollection.Add(Gini("BAT", NM8(xx), "", MSini), NM8(xx))
            Next
        Else
            MaxBat = -1
        End If
    End Function
    ''' <summary>
    ''' Writes slots 2 to 19 as HIS2 to HIS19.
    ''' </summary>
    Public Sub Save_His()
        Dim xx As Integer
        For xx = 2 To MaxHis - 1
            Wini("SYSTEM", "HIS" & Format(xx, ""), CommandHistory(xx), MSini)
        Next
    End Sub
    ''' <summary>
    ''' Reads HISn back into slot n-1, so a list that is saved and reloaded moves each entry one
    ''' slot newer.
    ''' </summary>
    Public Function Load_His()
        Dim xx As Integer
        For xx = 2 To MaxHis - 1
            CommandHistory(xx - 1) = Gini("SYSTEM", "HIS" & Format(xx, ""), "", MSini)
        Next
    End Function
    Public Sub Load_Clip()
        ClipFlg = Gini("SET", "CLIPFLG", "0", MSini)
        ' Called here so the C marker in the title matches the loaded flag.
        UpdateTitle()
    End Sub
    Public Sub Load_WndMove()
        ' The default is the current value, which Main sets to 1 before Start runs.
        WndMove = Val(Gini("SET", "MOVE", Format(WndMove, ""), MSini))
    End Sub
    '------------------------------------------------------------------------------------------------------------------検索処理
    Public Function RunBatch(ByVal fnc As String) As Integer
        On Error GoTo ErrH
        Dim cc As String
        cc = BatchCollection.Item(fnc)
        If BatOpt <> "" Then BatOpt = " " & BatOpt
        KD = 1
        GoNext(cc & BatOpt, True)
        KD = 0
        Return 1
ErrH:
        ' An error in the alias's own commands ends its run; only a missing alias gives 0.
        If cc IsNot Nothing Then KD = 0 : Return 1
        Return 0
    End Function
    ''' <summary>
    ''' Takes "modifiers key" as two numbers, with non-numeric parts read as 0 by Val. It saves them
    ''' before registering so the choice persists, and replaces any earlier hot key under id 1000.
    ''' Key 0 removes the hot key and shows ACTIVEKEY_DEL.
    ''' </summary>
    Public Sub Set_HotKey(ByVal fnc As String)
        Dim xx, ModK, keys As Integer
        Dim AA() As String
        AA = Split2(fnc, 1)
        ModK = Val(AA(0))
        keys = Val(AA(1))
        Wini("SET", "ACTIVEKEY-EX", Format(ModK, ""), MSini)
        Wini("SET", "ACTIVEKEY", Format(keys, ""), MSini)
        If HotKeyD = 1 Then xx = UnregisterHotKey(Form1.Handle, &H3E8)
        If keys <> 0 Then
            xx = RegisterHotKey(Form1.Handle, &H3E8, ModK, keys)
            HotKeyD = 1
            ShowAnswer("ACTIVEKEY_SET", OkTone)
        Else
            HotKeyD = 0
            ShowAnswer("ACTIVEKEY_DEL", OkTone)
        End If
    End Sub
    ''' <summary>
    ''' Scans F1 to F15 (virtual keys from &amp;H70). A key counts only on its change to down, which
    ''' FncSt tracks; at that moment Shift, Ctrl and Alt (&amp;H10 to &amp;H12) add 1, 2 and 4 to
    ''' FKeys. When the total equals FunctionKeyModifier, the key's command runs with history and
    ''' the loop ends, so one call runs at most one command. Example: Ctrl+Alt+F3 gives 6, which
    ''' matches the default, and runs FunctionKeyCommands(2).
    ''' </summary>
    Public Function CheckFunctionKeys()
        Dim xx, FKeys As Integer
        For xx = 0 To 14
            Dim chk8 As Short
            Dim yy As Integer
            chk8 = GetAsyncKeyState(xx + &H70)
            If chk8 <> 0 Then
                ' A press with the wrong modifiers still sets the latch, so the key has to be
                ' released before it can fire.
                If FncSt(xx) = 0 Then
                    FncSt(xx) = 1
                    For yy = 0 To 2
                        chk8 = GetAsyncKeyState(yy + &H10)
                        If chk8 <> 0 Then FKeys += 2 ^ yy
                    Next
                    If FunctionKeyModifier = FKeys Then
                        GoNext(FunctionKeyCommands(xx), False)
                        xx = 14
                    End If
                End If
            Else
                FncSt(xx) = 0
            End If
        Next
    End Function
    '------------------------------------------------------------------------------------------------------------------Clip操作
    Public Sub ClipExec()
        Dim chk() As String
        Dim chk2 As String
        chk2 = System.Windows.Forms.Clipboard.GetDataObject()?.GetData(GetType(String))
        If InStr(chk2, ":") <> 0 Then
            chk = Split(chk2, ":", 2)
            Select Case UCase(chk(0))
                Case "MSCMD"
                    ' The clipboard is emptied before the command runs so the same text cannot
                    ' trigger again. ClipFlg is 0 during the run and is reloaded from SET/CLIPFLG
                    ' afterwards, not restored from its old value.
                    ClipFlg = 0
                    System.Windows.Forms.Clipboard.SetDataObject("")
                    GoNext(chk(1), False)
                    ClipFlg = Gini("SET", "CLIPFLG", "0", MSini)
            End Select
        End If
    End Sub
    '------------------------------------------------------------------------------------------------------------------SKIN
    Public Structure SKIN_DT
        Public AnswerCode As Integer
        Public SEC As String
        Public FileName As String
        Public FrameRightX As Long
        Public FrameRightY As Long
        Public FrameLeftX As Long
        Public FrameLeftY As Long
        Public ImageY As Long
        Public ImageWidth As Long
    End Structure
End Module

' Carries out the launcher's command verbs for ending the program, file operations, program
' launch, property sheets, INI access, archive calls, file search and power control. Each verb
' replies through ShowAnswer with a message key and a tone, often after filling MessageDefs as
' message arguments. Numeric results of SHFileOperation and the archive call become reply keys by
' looking the code up in MSGini, with an error key when it is not listed. A second module keeps a
' per-minute timer schedule as two flag strings: Tmr_Read loads them, CheckTimer tests them and
' MarkTimer changes them and saves them to MSini. A third module sets titles from the assembly
' version and pastes text through the clipboard.
Imports System.Runtime.InteropServices

Module ms_shell

    ''' <summary>
    ''' Set to 1 by the first Cmd_Bye, so the end message, the saves and the ENDEXEC batch run once
    ''' even when Cmd_Exit or Cmd_Power call it again.
    ''' </summary>
    Private Bye As Integer

	Structure SHELLEXECUTEINFO
		Dim cbSize As Integer
		Dim fMask As Integer
		Dim hWnd As IntPtr
		<MarshalAs(UnmanagedType.LPStr)> Public lpVerb As String
		<MarshalAs(UnmanagedType.LPStr)> Public lpFile As String
		<MarshalAs(UnmanagedType.LPStr)> Public lpParameters As String
		<MarshalAs(UnmanagedType.LPStr)> Public lpDirectory As String
		Dim nShow As Integer
		Dim hInstApp As Integer
		Dim lpIDList As Integer
		<MarshalAs(UnmanagedType.LPStr)> Public lpClass As String
		Dim hkeyClass As IntPtr
		Dim dwHotKey As Integer
		Dim hIcon As IntPtr
		Dim hProcess As IntPtr
	End Structure

	Structure SHFILEOPSTRUCT
		Dim hWnd As IntPtr
		Dim wFunc As Integer
		<MarshalAs(UnmanagedType.LPStr)> Public pFrom As String
		<MarshalAs(UnmanagedType.LPStr)> Public pTo As String
		Dim fFlags As Short
		Dim fAnyOperationsAborted As Integer
		Dim hNameMappings As Integer
		<MarshalAs(UnmanagedType.LPStr)> Public lpszProgressTitle As String
	End Structure

    Public Declare Function ShellExecuteEx Lib "SHELL32" (ByRef lpExecInfo As SHELLEXECUTEINFO) As Integer
	Public Declare Function ShellExecute Lib "SHELL32" Alias "ShellExecuteA" (ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal lpOperation As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFile As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpParameters As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
	Public Declare Function SHFileOperation Lib "shell32.dll" (ByRef lpFileOp As SHFILEOPSTRUCT) As Integer
    '--------------------------------------------------------------------------------
    Public Sub Cmd_Exit(ByVal fnc As String)
        ' Passing "NO" in any case skips the position and history saves and the ENDEXEC batch, but
        ' the end message still appears before MainEnd.
        Cmd_Bye(fnc)
        MainEnd()
    End Sub

    Public Sub Cmd_Bye(ByVal fnc As String)
        If Bye = 0 Then
            ShowAnswer("SYSTEM_END", OkTone)
            If UCase$(fnc) <> "NO" Then
                If WndMove = 1 Then Save_XY() '強制移動位置保存
                Save_His()
                RunBatch("ENDEXEC")
            End If
            Bye = 1
        End If
    End Sub

    Public Sub Cmd_SHFO(ByVal fnc As String)
        Dim fnc2 As String() = Split2(fnc, 1)
        ' With a second element the whole text goes to FileOperation; otherwise CD, which reports
        ' the current directory, is the only valid single verb.
        If fnc2(1) <> "" Then
            FileOperation(fnc)
            Exit Sub
        End If
        Select Case UCase$(fnc2(0))
            Case "CD"
                ShowAnswer(CurDir(), OkTone)
            Case Else
                ShowAnswer("SHFO_NOOPT", NgTone)
        End Select
    End Sub

    Public Function FileOperation(ByVal fnc As String)
        Dim fOPS As SHFILEOPSTRUCT
        Dim RET1, Ret2, bt1 As Integer
        bt1 = 0
        Ret2 = 1
        Dim fnc2 As String() = Split2(fnc, 2)
        fOPS.hWnd = Form1.Handle
        ' SHFileOperation reads pFrom as a list ended by an empty string, so an extra Chr(0)
        ' follows the one the marshaler appends; pTo gets the same.
        fOPS.pFrom = C34Chk(fnc2(1), 0) & Chr(0)   '変換元ファイル名の最後はNULLで終わるのだ 
        ' Three elements are verb, source and target; for DEL the third is a flag value instead of
        ' a target, so "DEL a.txt 16" sets fFlags to 16.
        If fnc2(2) <> "" Then
            fOPS.pTo = C34Chk(fnc2(2), 0) & Chr(0)
            Select Case UCase$(fnc2(0))
                Case "COPY"                   'コピー
                    fOPS.wFunc = 2
                    bt1 = 1
                Case "MOVE"                   '移動
                    fOPS.wFunc = 1
                    bt1 = 1
                Case "RENAME"                 'リネーム
                    fOPS.wFunc = 4
                    bt1 = 1
                Case "DEL"
                    fOPS.wFunc = 3              '削除
                    fOPS.pTo = vbNullString     '削除の場合、必要ない
                    fOPS.fFlags = Val(fnc2(2))  '値はFOF_FLAGS
                    bt1 = 1
            End Select
        Else
            ' Two elements: DEL runs with default flags, while MD, CD and CHDRIVE use the VB
            ' runtime directly and report code 0 without calling the shell.
            Select Case UCase$(fnc2(0))
                Case "DEL"
                    fOPS.wFunc = 3
                    bt1 = 1
                Case "MD"
                    MkDir(C34Chk(fnc2(1), 0))
                    Ret2 = 0
                Case "CD"
                    ChDir(C34Chk(fnc2(1), 0))
                    Ret2 = 0
                Case "CHDRIVE"
                    ChDrive(C34Chk(fnc2(1), 0))
                    Ret2 = 0
            End Select
        End If
        ' Only these four verbs reach SHFileOperation; an unknown verb leaves Ret2 at 1, so the
        ' reply is whatever MSGini lists for code 1.
        If bt1 = 1 Then
            Ret2 = SHFileOperation(fOPS)
        End If

        ' If MSGini has a SHFO entry for the code, for example 0, the key becomes SHFO_0 with
        ' OkTone; otherwise it is SHFO_ERR with NgTone.
        Dim RES1 As String = Gini("SHFO", Format$(Ret2), "", MSGini)
        Dim RES2 As Integer
        If RES1 <> "" Then
            RES1 = "SHFO_" & Format$(Ret2)
            RES2 = OkTone
        Else
            RES1 = "SHFO_ERR"
            RES2 = NgTone
        End If
        MessageDefs(0) = Format$(Ret2)
        ShowAnswer(RES1, RES2)
    End Function

    Public Sub Cmd_Shell(ByVal fnc As String, ByVal fnc2 As String)
        Dim PT As Long
        ' fnc is the verb and fnc2 its argument text; ".R" reloads all settings instead of
        ' launching anything.
        Select Case fnc
            Case "SH" : PT = FileExec(fnc2)
            Case "SUDO" : PT = FileExec_SUDO(fnc2)
            Case ".R"
                Load_All()
                ShowAnswer("SYSTEM_INILOAD", OkTone)
        End Select
    End Sub

    Public Function FileExec(ByVal fnc As String) As Integer
        ' SH_WAIT with -1 before the launch and an empty answer with -2 after it bracket the
        ' ShellExecute call.
        ShowAnswer("SH_WAIT", -1)
        Dim p As String
        Dim IntRet As Integer
        Dim tmpINT As Object
        Dim fnc2 As String() = Split2(fnc, 1)
        ' The default working directory comes from the folder part of the program path.
        p = P_Yen(Div_D_F_D(fnc2(0)))
        ' A ">" marks the working directory, replacing the one taken from the program path. Left
        ' drops the ">" and the character before it: "a.txt >C:\work" gives arguments "a.txt" and
        ' directory "C:\work\"; ">C:\work" alone gives no arguments.
        tmpINT = InStr(fnc2(1), ">")          '作業指定呼び出し
        If tmpINT <> 0 Then
            p = Mid$(fnc2(1), tmpINT + 1, Len(fnc2(1)))
            fnc2(1) = Left(fnc2(1), If(tmpINT > 1, tmpINT - 2, 0))
            If Right(p, 1) <> "\" Then p = p & "\"
        End If
        ' ShellExecute returns a value above 32 on success; that value goes back to Cmd_Shell.
        IntRet = ShellExecute(Form1.Handle, "OPEN", fnc2(0), fnc2(1), p, 1)
        ShowAnswer("", -2)
        Return IntRet
    End Function

    ''' <summary>
    ''' Parses like FileExec, including the "&gt;" working-directory rule; only the verb differs,
    ''' and RUNAS asks Windows to start the program with elevated rights.
    ''' </summary>
    Public Function FileExec_SUDO(ByVal fnc As String) As Integer
        ShowAnswer("SH_WAIT", -1)
        Dim p As String
        Dim IntRet As Integer
        Dim tmpINT As Object

        Dim fnc2 As String() = Split2(fnc, 1)
        p = P_Yen(Div_D_F_D(fnc2(0)))
        tmpINT = InStr(fnc2(1), ">")          '作業指定呼び出し
        If tmpINT <> 0 Then
            p = Mid$(fnc2(1), tmpINT + 1, Len(fnc2(1)))
            fnc2(1) = Left(fnc2(1), If(tmpINT > 1, tmpINT - 2, 0))
            If Right(p, 1) <> "\" Then p = p & "\"
        End If

        IntRet = ShellExecute(Form1.Handle, "RUNAS", fnc2(0), fnc2(1), p, 1)
        ShowAnswer("", -2)
        Return IntRet
    End Function

    Public Sub Cmd_Prop(ByVal fnc As String)
        Dim IntRet As Integer
        Dim shtmp As SHELLEXECUTEINFO
        ' ShellExecuteEx needs cbSize to match the marshaled layout, so it is measured with
        ' Marshal.SizeOf.
        shtmp.cbSize = Marshal.SizeOf(shtmp)
        shtmp.fMask = &H44C
        shtmp.hWnd = Form1.Handle
        ' The properties verb opens the shell's property sheet for the path in fnc; no reply is
        ' shown afterwards.
        shtmp.lpVerb = "properties"
        shtmp.lpFile = fnc
        shtmp.lpParameters = vbNullChar
        shtmp.lpDirectory = vbNullChar
        shtmp.nShow = 0
        shtmp.hInstApp = 0
        shtmp.lpIDList = 0
        ShellExecuteEx(shtmp)
        IntRet = shtmp.hInstApp
    End Sub

    Public Sub IniReadWrite(ByVal fnc As String)
        Dim RESNUM As Integer = -1
        ' Five elements are operation, INI file, section, key, and either the value to write or
        ' the SetD slot to read into. Only the first character of the operation counts, so "READ"
        ' acts as R; "R a.ini S K 3" stores the value of K in SetD(3).
        Dim fnc2 As String() = Split2(fnc, 4)
        If fnc2(0) <> "" Then
            Select Case Asc(UCase(fnc2(0)))
                Case 82 'R
                    ' The fifth word is the SetD slot; only slots 0 to 9 are read, and any other
                    ' slot or a non-numeric word gives the error reply.
                    If IsNumeric(fnc2(4)) Then RESNUM = Val(fnc2(4)) Else Exit Select
                    If RESNUM < 0 Or RESNUM > 9 Then RESNUM = -1 : Exit Select
                    SetD(RESNUM) = Gini(fnc2(2), fnc2(3), "", fnc2(1))
                Case 87 'W
                    ' A write needs a key; RESNUM 10 selects the write reply, and an empty key
                    ' leaves -1 and the error reply.
                    If fnc2(3) <> "" Then
                        RESNUM = 10
                        Wini(fnc2(2), fnc2(3), fnc2(4), fnc2(1))
                    End If
            End Select
        End If
        Dim i As Integer
        ' MessageDefs(0) to (3) get file, section, key and fifth element on every outcome; a
        ' successful read then replaces (3) with the value read and puts the slot in (4).
        For i = 0 To 3
            MessageDefs(i) = fnc2(i + 1)
        Next
        Select Case RESNUM
            Case 0 To 9
                MessageDefs(3) = SetD(RESNUM)
                MessageDefs(4) = Format$(RESNUM)
                ShowAnswer("INI_R-OK", OkTone)
            Case 10
                ShowAnswer("INI_W-OK", OkTone)
            Case -1
                ShowAnswer("INI_ERR", NgTone)
        End Select
    End Sub

    Public Sub Lha32(ByVal fnc As String)
        ' The archive call is tried only when SCH_File can locate UNLHA32.DLL; otherwise
        ' LHA32_NONE is the reply.
        If SCH_File("UNLHA32.DLL") = "" Then
            ShowAnswer("LHA32_NONE", NgTone)
            Exit Sub
        End If
        Dim RET1, RET2 As Integer
        ' This buffer receives the call's output; its capacity of 1024 is also passed as the
        ' limit.
        Dim longstr As New System.Text.StringBuilder(1024)        '実行結果を受け取る 
        fnc &= Chr(0)
        RET1 = UnlhaNative.Unlha(Form1.Handle, fnc, longstr, 1024)
        ' The reply is chosen as in FileOperation, from the LHA32 section of MSGini keyed by the
        ' return code.
        Dim RES1 As String = Gini("LHA32", Format$(RET1), "", MSGini)
        Dim RES2 As Integer
        If RES1 <> "" Then
            RES1 = "LHA32_" & Format$(RET1)
            RES2 = OkTone
        Else
            RES1 = "LHA32_ERR"
            RES2 = NgTone
        End If
        MessageDefs(0) = Format$(RET1)
        ShowAnswer(RES1, RES2)
    End Sub

    Public Sub Cmd_Search(ByVal fnc As String)
        Dim RES1 As String
        Dim RES2 As Integer = OkTone
        Dim P, F As String
        ' The path splits into directory and file name for a tree search; a found result goes to
        ' ShowAnswer in place of a message key, and an empty one gives SEARCH_ERR with fnc in
        ' MessageDefs(0).
        P = Div_D_F_D(fnc)
        F = Div_D_F_F(fnc)
        RES1 = SCH_File_Tree(P, F, False)
        MessageDefs(0) = fnc
        If RES1 = "" Then RES1 = "SEARCH_ERR" : RES2 = NgTone
        ShowAnswer(RES1, RES2)
    End Sub

    Public Sub Cmd_Which(ByVal fnc As String)
        Dim RES1 As String
        Dim RES2 As Integer = OkTone
        ' Looks up the bare name with SCH_File and replies the same way as Cmd_Search.
        RES1 = SCH_File(fnc)
        MessageDefs(0) = fnc
        If RES1 = "" Then RES1 = "SEARCH_ERR" : RES2 = NgTone
        ShowAnswer(RES1, RES2)
    End Sub

    Public Sub Cmd_Power(ByVal fnc As String)
        Dim fnc2 As String() = Split2(fnc, 1)
        ' The end steps run before the verb is checked, so even an unknown verb saves state and
        ' then leaves hd at 0.
        Cmd_Bye("")
        Dim hd As Integer
        Select Case UCase(fnc2(0))
            Case "RESET" : hd = EWX_REBOOT
            Case "SHUTDOWN" : hd = EWX_POWEROFF
            Case "LOGOFF" : hd = EWX_LOGOFF
            ' EWE reads raw exit flags in hex from the second element, so "EWE 1" gives 1.
            Case "EWE" : hd = Val("&H" & fnc2(1))
        End Select
        ' FORCED as the second element ORs 4 into whatever flags were chosen.
        If UCase(fnc2(1)) = "FORCED" Then
            hd = hd Or 4
        End If
        WindowsExitNative.ExitWindowsNT(hd, 0)
    End Sub

    Public Sub Cmd_Suspend(ByVal fnc As String)
        Dim suspendst As Boolean = False
        Dim RES As String = "SYSTEM_SUSPEND"
        ' Only "S4" in any case selects hibernation; anything else suspends. The reply is shown
        ' before the machine sleeps.
        If UCase(fnc) = "S4" Then suspendst = True : RES = "SYSTEM_HIBERNATE"
        ShowAnswer(RES, OkTone)
        GoSuspend(suspendst)
    End Sub

End Module


Module ms_timer
    ''' <summary>
    ''' Each of the 240 characters holds six minute flags as its code minus 35, so '#' means none
    ''' set and 240 × 6 covers the 1440 minutes of a day.
    ''' </summary>
    Public TimerData As String
    ''' <summary>
    ''' Holds flags for the same minutes; a set bit makes CheckTimer return 2 instead of 1.
    ''' </summary>
    Public TimerDayData As String

    ''' <summary>
    ''' Tim starts with hh:mm. Returns 0 when the minute is not flagged, 1 when it is, and 2 when
    ''' TimerDayData flags it too; when flagged, Cmd gets the command stored in MSini under the
    ''' minute number.
    ''' </summary>
    Public Function CheckTimer(ByVal Tim As String, ByRef Cmd As String) As Integer
        Dim TMR_T2 As Integer = 0
        Dim TMR_DT2 As Integer
        Dim TmrCmd As String = Nothing
        Dim dbt As Integer = TimeToMinutes(Left(Tim, 5))
        ' For example, 10:15 gives 615 minutes, character 103 (615 \ 6 + 1) and bit 3, mask 8.
        Dim dt As Integer = (dbt \ 6) + 1
        Dim dft As Integer = (dbt Mod 6) '0〜5
        Dim Hantei As Integer
        Hantei = Asc(Mid(TimerData, dt, 1)) - 35
        ' The comparison is Boolean, and True stored in an Integer becomes -1, which is the value
        ' tested below.
        Hantei = ((Hantei And (2 ^ dft)) = (2 ^ dft))
        If Hantei = -1 Then
            TMR_T2 = 1
            TmrCmd = Gini("TIMER", Format$(dbt), "", MSini)
            TMR_DT2 = Asc(Mid(TimerDayData, dt, 1)) - 35
            TMR_DT2 = ((TMR_DT2 And (2 ^ dft)) = (2 ^ dft))
            If TMR_DT2 = -1 Then TMR_T2 = 2
        End If
        Cmd = TmrCmd
        Return TMR_T2
    End Function

    Public Function TimeToMinutes(ByVal fnc2 As String) As Integer      'hh:mm(5)
        ' Characters 1–2 are the hours and 4–5 the minutes, so "07:30" gives 450; Val turns
        ' non-numeric parts into 0.
        Dim TMP1 As Integer = Val(Mid$(fnc2, 1, 2))
        Dim TMP2 As Integer = Val(Mid$(fnc2, 4, 2))
        TMP1 = TMP1 * 60 + TMP2
        Return TMP1
    End Function

    ''' <summary>
    ''' Returns 2 and changes nothing unless Fnc1 has five characters, hours below 24 and minutes
    ''' below 60, so "24:00" is refused; otherwise an empty fnc2 clears the minute and returns 0,
    ''' and a non-empty one sets it and returns 1.
    ''' </summary>
    Public Function MarkTimer(ByVal Fnc1 As String, ByVal fnc2 As String, Optional ByVal OnlyOne As Boolean = False) As Long
        Dim Tmp1, Tmp3, Tmp4, Tmp5 As Integer
        Dim ERR As Long = 2
        If Len(Fnc1) = 5 Then
            Tmp4 = Left(Fnc1, 2)
            Tmp5 = Right(Fnc1, 2)
            If Tmp4 < 24 And Tmp5 < 60 Then
                Tmp1 = TimeToMinutes(Fnc1)
                Tmp3 = (Tmp1 \ 6) + 1
                Tmp4 = Tmp1 Mod 6 '0〜5
                Tmp5 = Asc(Mid(TimerData, Tmp3, 1)) - 35
                If fnc2 = "" Then
                    ERR = 0
                    Tmp5 = Tmp5 And Not (2 ^ Tmp4)
                Else
                    ERR = 1
                    Tmp5 = Tmp5 Or (2 ^ Tmp4)
                End If
                Mid(TimerData, Tmp3, 1) = Chr(Tmp5 + 35)
                ' TimerDayData changes only this minute's bit: set for TIMER1, cleared otherwise.
                Tmp5 = Asc(Mid(TimerDayData, Tmp3, 1)) - 35
                If OnlyOne And fnc2 <> "" Then Tmp5 = Tmp5 Or (2 ^ Tmp4) Else Tmp5 = Tmp5 And Not (2 ^ Tmp4)
                Mid(TimerDayData, Tmp3, 1) = Chr(Tmp5 + 35)
                ' Both flag strings and the minute's command are saved together, keeping the INI
                ' in step with memory; clearing a minute stores an empty command.
                Wini("TIMER", "DATA", TimerData, MSini)
                Wini("TIMER", "DAT1", TimerDayData, MSini)
                Wini("TIMER", Format$(Tmp1), fnc2, MSini)
            End If
        End If
        Return ERR
    End Function

    Public Sub Tmr_Read()
        ' Missing keys default to 240 '#' characters, a day with no minute flagged.
        TimerData = Gini("TIMER", "DATA", New String("#"c, 240), MSini)
        TimerDayData = Gini("TIMER", "DAT1", New String("#"c, 240), MSini)
    End Sub
End Module

Module PublicFunctions
    Public Sub SetTitle(ByVal OBJ As Object, Optional ByVal BetaView As Boolean = False)
        ' OBJ is late-bound and needs only a Text property; the title is the product name with
        ' major.minor, and BetaView adds β and the build number.
        Dim WFV As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)

        If BetaView = False Then
            OBJ.Text = WFV.ProductName & " Ver " & Format$(WFV.FileMajorPart) & "." & Format$(WFV.FileMinorPart)
        Else
            OBJ.Text = WFV.ProductName & " Ver " & Format$(WFV.FileMajorPart) & "." & Format$(WFV.FileMinorPart) & " β" & Format$(WFV.FileBuildPart)
        End If

    End Sub
    '------------------------------------------------------------------------------------------

    Public Sub PasteByClip(ByVal Txt As String, ByVal hWnd As IntPtr)
        ' The current clipboard text is kept, Txt is placed on the clipboard, and SendMessage
        ' delivers &H302 to the window and waits for it; then the kept text is put back.
        Dim clp As String = Clipboard.GetDataObject?.GetData(GetType(String))
        Clipboard.SetDataObject(Txt)
        SendMessage(hWnd, &H302, 0, 0)
        If clp IsNot Nothing Then Clipboard.SetDataObject(clp)
    End Sub

End Module

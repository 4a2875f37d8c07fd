''' <summary>
''' Handles two text commands whose string Split2 divides into an upper-cased subcommand and an
''' argument. One command passes the argument through conv_Path helpers into ms_main.ConvText; the
''' other edits the shared ms_main.TextList. Every branch reports its outcome through
''' DesktopGraphics.ShowAnswer with a message key and OkTone or NgTone.
''' </summary>
Friend Module ms_text

    'Text Conv
    Public Sub Cmd_Convtext(ByVal fnc As String)
        Dim CMDP() As String
        Dim FuncP As String
        Dim ArgP As String

        Dim rc As Boolean = True


        CMDP = Split2(fnc, 1)
        FuncP = UCase(CMDP(0))
        ArgP = CMDP(1)

        ' An empty argument is rejected before the mode is checked, so an unknown mode with no
        ' argument reports TXTERR.
        If ArgP <> "" Then
            Select Case FuncP
                Case "PATH_DF"
                    'Path
                    ms_main.ConvText = conv_Path.Div_F_K(conv_Path.C34Chk(ArgP, 0))
                    'Path D
                Case "PATH_D"
                    ms_main.ConvText = conv_Path.Div_D_F_D(conv_Path.C34Chk(ArgP, 0))
                Case "PATH_FE"
                    ms_main.ConvText = conv_Path.Div_D_F_F(conv_Path.C34Chk(ArgP, 0))

                Case Else
                    ' Clearing rc stops the success answer below from also being shown.
                    rc = False
                    DesktopGraphics.ShowAnswer("CONVTEXT_MODEERR", NgTone)
            End Select

            If rc Then
                DesktopGraphics.ShowAnswer("CONVTEXT_OK", OkTone)
            End If
        Else
            DesktopGraphics.ShowAnswer("CONVTEXT_TXTERR", NgTone)
        End If
    End Sub

    Public Sub Cmd_Textlist(ByVal fnc As String)
        Dim CMDP() As String
        Dim FuncP As String
        Dim ArgP As String

        CMDP = Split2(fnc, 1)

        FuncP = UCase(CMDP(0))
        ArgP = CMDP(1)
        Dim flist As ArrayList
        Dim e As IEnumerator
        Dim r As String


        Select Case FuncP
            Case "CLEAR"
                ms_main.TextList.Clear()
                DesktopGraphics.ShowAnswer("TEXTLIST_CLEAR", OkTone)
            Case "ADD"
                If ArgP <> "" Then
                    ms_main.TextList.Add(ArgP)
                    ' Besides being appended, the newest added text also replaces MessageDefs(0).
                    ms_main.MessageDefs(0) = ArgP
                    DesktopGraphics.ShowAnswer("TEXTLIST_ADD", OkTone)
                Else
                    DesktopGraphics.ShowAnswer("TEXTLIST_ADDERR", NgTone)
                End If

            Case "FILESEARCH"
                If ArgP <> "" Then
                    ' conv_Path splits the argument into the directory and file pattern that
                    ' SCH_File_List takes; the matches are appended to whatever TextList already
                    ' holds.
                    flist = SCH_File_List(conv_Path.Div_D_F_D(conv_Path.C34Chk(ArgP, 0)), conv_Path.Div_D_F_F(conv_Path.C34Chk(ArgP, 0)))

                    e = flist.GetEnumerator()
                    While e.MoveNext()
                        r = e.Current
                        ms_main.TextList.Add(r)
                    End While

                    ' Reported as success even when no file matched.
                    DesktopGraphics.ShowAnswer("TEXTLIST_FILESEARCH", OkTone)
                Else
                    DesktopGraphics.ShowAnswer("TEXTLIST_FSERR", NgTone)
                End If


            Case Else
                DesktopGraphics.ShowAnswer("TEXTLIST_CMDERR", NgTone)
        End Select
    End Sub
End Module

' Drives CD audio and MIDI playback through Windows MCI command strings, with a simple repeat
' mode. SendMciCommand sends each command and turns the result or error into text. RePeat plays
' one CD track and MIDI playback is started by RpMidi, and each stores its play command in cmdRP
' and sets RepeatState to 1. CheckRepeatPlayback then reissues cmdRP whenever MusicDevice reports
' it has stopped. The module fields are shared by all of these.
Imports VB = Microsoft.VisualBasic
Imports System.Text

Module MciPlayer
    Public Declare Ansi Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As StringBuilder, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
    Public Declare Ansi Function mciGetErrorString Lib "winmm.dll" Alias "mciGetErrorStringA" (ByVal dwError As Integer, ByVal lpstrBuffer As StringBuilder, ByVal uLength As Integer) As Integer
    ''' <summary>
    ''' Reused reply and error buffers whose capacities match the lengths passed to the API.
    ''' </summary>
    Private rtnMsg As New StringBuilder(512), errMsg As New StringBuilder(256)

    ''' <summary>
    ''' MusicDevice must be "CDDA" or "MIDI" for a restart; txt holds reply text the callers
    ''' discard.
    ''' </summary>
    Public MusicDevice As String, txt As String, cmdRP As String, RepeatState As Integer

    Function CheckRepeatPlayback() As Object
        If RepeatState = 1 Then
            Call SendMciCommand("STATUS " & MusicDevice & " MODE", txt)
            If txt = "stopped" Then
                Select Case MusicDevice
                    Case "CDDA"
                        ' cmdRP holds millisecond positions, so the format is switched for the
                        ' replay and restored to MSF afterwards.
                        Call SendMciCommand("SET CDDA TIME FORMAT MILLISECONDS", txt)
                        Call SendMciCommand(cmdRP, txt)
                        Call SendMciCommand("SET CDDA TIME FORMAT MSF", txt)
                    Case "MIDI"
                        Call SendMciCommand(cmdRP, txt)
                End Select
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns 0 with the reply in Msg on success, the MCI error code with its text on failure, and
    ''' -1 for an empty command.
    ''' </summary>
    Function SendMciCommand(ByVal Cmd As String, ByRef Msg As String) As Long
        Dim W_LNG As Long
        If Cmd <> "" Then
            W_LNG = mciSendString(Cmd, rtnMsg, 512, 0)
            If W_LNG <> 0 Then
                ' A zero return means no error text was found, so a generic message is used
                ' instead.
                If mciGetErrorString(CInt(W_LNG), errMsg, 256) = 0 Then
                    Msg = "その他のエラーです"
                Else
                    Msg = errMsg.ToString
                End If
                SendMciCommand = W_LNG
            Else
                Msg = rtnMsg.ToString
                SendMciCommand = 0
            End If
        Else
            Msg = "コマンドを入力してね"
            SendMciCommand = -1
        End If
    End Function
    Function RePeat(ByVal Tr As Integer) As String
        RePeat = ""
        If Tr = 0 Then      'Track0はSTOP
            Call SendMciCommand("STOP CDDA", txt)
            RepeatState = 0
        Else
            ' Milliseconds let the track start and length be added as plain integers.
            Call SendMciCommand("SET CDDA TIME FORMAT MILLISECONDS", txt)
            Dim W_LNG As Long, CmPS As String, CmLS As String
            W_LNG = SendMciCommand("STATUS CDDA POSITION TRACK " & Format(Tr, ""), CmPS)  'CmPS に トラックTr の先頭位置が入ります。
            ' On failure the error text is returned and RepeatState is left unchanged; on success
            ' "" is returned.
            If W_LNG <> 0 Then
                RePeat = CmPS
            Else
                W_LNG = SendMciCommand("STATUS CDDA LENGTH TRACK " & Format(Tr, ""), CmLS) '次にCmLS にトラックの長さが入ります。
                ' E.g. start 120000 plus length 200000 gives end 320000, giving "PLAY CDDA FROM
                ' 120000 TO 320000".
                CmLS = Format(CLng(CmPS) + CLng(CmLS), "") 'CmLS にはトラック Tr の末尾の位置が入ります。
                cmdRP = "PLAY CDDA FROM " & CmPS & " TO " & CmLS
                Call SendMciCommand(cmdRP, txt)
                Call SendMciCommand("SET CDDA TIME FORMAT MSF", txt)
                RepeatState = 1
            End If
        End If
    End Function
    Function RpMidi(ByVal TrFN As String) As Object
        ' Any earlier MIDI file is closed first, so an empty name simply stops playback and turns
        ' repeat off.
        Call SendMciCommand("STOP MIDI", txt)
        Call SendMciCommand("CLOSE MIDI", txt)
        RepeatState = 0
        If TrFN <> "" Then
            Dim W_LNG As Long
            ' The quotes keep paths with spaces intact, and the MIDI alias is the name every later
            ' command uses.
            W_LNG = SendMciCommand("OPEN """ & TrFN & """ ALIAS MIDI", txt)
            cmdRP = "PLAY MIDI FROM 0"
            W_LNG = SendMciCommand(cmdRP, txt)
            RepeatState = 1
        End If
    End Function
End Module

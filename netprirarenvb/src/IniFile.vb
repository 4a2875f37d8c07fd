Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Wraps the ANSI profile APIs, so text is converted with the system code page.
''' </summary>
Public Class IniFile
    '-------------------------------------------------------------------------------
    ' ini ファイル操作用 API 定義
    ' ・.INI ファイルを操作する API は４個あります。
    ' *①iniファイルから指定したキーの値を取り出して返す関数
    Private Declare Ansi Function GetPrivateProfileString Lib "KERNEL32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer
    '指定セクション内のキーと値を一括して取り出せる'＆監視ルーチン用
    Private Declare Ansi Function GetPrivateProfileStringB Lib "KERNEL32" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString As IntPtr, ByVal nSize As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer
    '＊②iniファイルに書き込む関数（キーの値を書き換える）
    Private Declare Ansi Function WritePrivateProfileString Lib "KERNEL32" Alias "WritePrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer
    ' Sectionを全て取得して一覧にする
    Private Declare Ansi Function GetPrivateProfileSectionNames Lib "KERNEL32" Alias "GetPrivateProfileSectionNamesA" (ByVal lpszReturnBuffer As IntPtr, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ' -------------------------------------------------------------------------------
    Public Shared Sub Wini(ByVal SecN As String, ByVal KeyN As String, ByVal txt As String, ByVal FN As String)
        Dim wR As Integer

        ' A null lpString deletes the key, so writing "" removes it rather than storing an empty
        ' value.
        If txt = "" Then
            txt = Nothing
        End If

        wR = WritePrivateProfileString(SecN, KeyN, txt, FN)
        ' Failure only shows a message box and throws nothing.
        If wR = 0 Then
            MsgBox(FN & Chr(13) & "への書き込みに失敗しました", vbExclamation)
        End If
    End Sub
    ''' <summary>
    ''' Values longer than the 256-character buffer come back truncated. DefTxt is returned when the
    ''' key is missing.
    ''' </summary>
    Public Shared Function Gini(ByVal SecN As String, ByVal KeyN As String, ByVal DefTxt As String, ByVal FN As String) As String
        Dim szIniBuf As New StringBuilder("", 256)
        Dim lRet As Integer

        lRet = GetPrivateProfileString(SecN, KeyN, DefTxt, szIniBuf, 256, FN)
        Return szIniBuf.ToString
    End Function
    Sub ini_Del_SecN(ByVal SecN As String, ByVal FN As String)
        ' A null key name removes the whole section.
        Call Wini(SecN, Nothing, Nothing, FN)
    End Sub
    ''' <summary>
    ''' A null key name returns every key name in the section, null-separated. Names beyond Size
    ''' bytes are cut off.
    ''' </summary>
    Private Shared Function GiniKeyN0(ByVal Size As Integer, ByVal SecN As String, ByVal FN As String) As String()
        Dim retK As Integer, pt As IntPtr
        '引数で与えられたセクション内の値の一覧

        pt = Marshal.AllocHGlobal(Size)        '文字列読み取り用バッファセット
        retK = GetPrivateProfileStringB(SecN, Nothing, Nothing, pt, Size, FN)
        '一括取得argB_Keyp(GinReadKeyAll)用　２４６以上(IntPtr値溢れ)なら上
        GiniKeyN0 = Buf2StrH(pt, retK)
        Marshal.FreeHGlobal(pt)
        Return GiniKeyN0
    End Function
    Public Shared Function GiniKeyN(ByVal SecN As String, ByVal FN As String) As String()
        GiniKeyN = GiniKeyN0(1024, SecN, FN)
    End Function
    Public Shared Function GiniKeyN2(ByVal SecN As String, ByVal FN As String) As String()
        GiniKeyN2 = GiniKeyN0(2048, SecN, FN)
    End Function
    Public Shared Function GiniSec(ByVal FN As String) As String()
        Dim retK As Integer, pt As IntPtr

        pt = Marshal.AllocHGlobal(1024)
        retK = GetPrivateProfileSectionNames(pt, 1024, FN)
        GiniSec = Buf2StrH(pt, retK)
        Marshal.FreeHGlobal(pt)

        Return GiniSec
    End Function
    ''' <summary>
    ''' Splits a null-separated ANSI list into an array. b has Len + 1 elements, so the extra zero
    ''' ends the last name. Example: "ab\0cd\0" with Len 6 builds "ab\tcd\t\t", which is cut at the
    ''' double tab to give {"ab", "cd"}. A list cut short by the buffer builds only one tab at its
    ''' end, and gives the names it holds.
    ''' </summary>
    Private Shared Function Buf2StrH(ByVal pt As IntPtr, ByVal Len As Integer) As String()
        Dim i As Integer = 0, j As Integer = 0
        Dim b(Len) As Byte
        Dim CNV_BUF As String

        Marshal.Copy(pt, b, 0, Len)
        'ELM415
        For i = 0 To Len
            If b(i) = 0 Then
                CNV_BUF &= System.Text.Encoding.Default.GetString(b, j, i - j) & vbTab
                j = i + 1
            End If
        Next
        ' An empty section or a missing file gives Len 0, which yields a single "" element.
        If Len > 0 Then
            CNV_BUF = Left(CNV_BUF, InStr(CNV_BUF & vbTab, vbTab & vbTab) - 1)
            Buf2StrH = Split(CNV_BUF, vbTab)
        Else
            Buf2StrH = New String() {""}
        End If
    End Function
End Class

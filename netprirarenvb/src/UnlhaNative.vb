' Declares entry points of the native UNLHA32.DLL archive library, with a structure mirroring its
' per-file record; every string parameter is marshalled as an ANSI (LPStr) pointer.
Imports System.Runtime.InteropServices ' Marshal関数や属性のために必要
Imports System.Text              ' StringBuilderクラスのために必要
Friend Module UnlhaNative

    'UNLHA.DLLが使用するデータの構造体 
    '(※DLLがCで書かれているので VB.NET では構造体を使います)
    Public Structure INDIVIDUALINFO
        '圧縮前サイズ 
        Dim dwOriginalSize As Integer
        '圧縮されたサイズ 
        Dim dwCompressedSize As Integer
        'ファイルのCRCチェックサム 
        Dim dwCRC As Integer
        'ファイルの属性 
        Dim uFlag As Integer
        'オペレーティングシステム識別子 
        Dim uOSType As Integer
        '圧縮率 
        Dim wRatio As Short
        '最後の更新日付 
        Dim wDate As Short
        '最後の更新時刻 
        Dim wTime As Short

    End Structure


    'unlha32.dllの関数のエクスポートに必要
    Declare Function Unlha Lib "UNLHA32.DLL" (ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal szCmdLine As String, <MarshalAs(UnmanagedType.LPStr)> ByVal szOutput As StringBuilder, ByVal dwSize As Integer) As Integer

    ''' <summary>
    ''' Returns an Integer archive handle, the type UnlhaFindFirst and UnlhaCloseArchive take, so a
    ''' caller opens first and closes that handle when done.
    ''' </summary>
    Declare Function UnlhaOpenArchive Lib "UNLHA32.DLL" (ByVal hWnd As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal szFileName As String, ByVal dwMode As Integer) As Integer

    Declare Function UnlhaCloseArchive Lib "UNLHA32.DLL" (ByVal hArc As Integer) As Integer

    Declare Function UnlhaFindFirst Lib "UNLHA32.DLL" (ByVal hArc As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal szWildName As String, ByVal lpSubInfo As INDIVIDUALINFO) _
    As Integer

    ''' <summary>
    ''' Takes a file name rather than a handle, so it needs no prior UnlhaOpenArchive call.
    ''' </summary>
    Declare Function UnlhaCheckArchive Lib "UNLHA32.DLL" (<MarshalAs(UnmanagedType.LPStr)> ByVal szFileName As String, ByVal iMode As Integer) As Integer

End Module

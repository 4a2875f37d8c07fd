Friend Module WindowPosNative


    ''' <summary>
    ''' HWND_TOP and HWND_DESKTOP are both 0. The negative values stand for topmost and not-topmost.
    ''' </summary>
    Public Const HWND_BOTTOM As Integer = 1
    Public Const HWND_BROADCAST As Long = &HFFFF
    Public Const HWND_DESKTOP As Integer = 0
    Public Const HWND_NOTOPMOST As Integer = -2
    Public Const HWND_TOP As Integer = 0
    Public Const HWND_TOPMOST As Integer = -1
    Public Const SWP_DRAWFRAME As Integer = &H20
    ''' <summary>
    ''' Some flags share a value: DRAWFRAME equals FRAMECHANGED, and NOOWNERZORDER equals
    ''' NOREPOSITION.
    ''' </summary>
    Public Const SWP_FRAMECHANGED As Integer = &H20
    Public Const SWP_HIDEWINDOW As Integer = &H80
    Public Const SWP_NOACTIVATE As Integer = &H10
    Public Const SWP_NOCOPYBITS As Integer = &H100
    Public Const SWP_NOMOVE As Integer = &H2
    Public Const SWP_NOOWNERZORDER As Integer = &H200
    Public Const SWP_NOREDRAW As Integer = &H8
    Public Const SWP_NOREPOSITION As Integer = &H200
    Public Const SWP_NOSIZE As Integer = &H1
    Public Const SWP_NOZORDER As Integer = &H4
    Public Const SWP_SHOWWINDOW As Integer = &H40

    ''' <summary>
    ''' With SWP_NOMOVE, x and y are ignored. With SWP_NOSIZE, cx and cy are ignored.
    ''' </summary>
    Public Declare Function SetWindowPos Lib "user32" ( _
       ByVal hwnd As IntPtr, ByVal hWndInsertAfter As Int32, ByVal x As Int32, _
       ByVal y As Int32, ByVal cx As Int32, ByVal cy As Int32, _
       ByVal wFlags As Int32) As Int32

End Module

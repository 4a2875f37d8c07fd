' Enables the shutdown privilege on the current process token, then asks Windows to log off, shut
' down, reboot or power off. ExitWindowsNT runs the whole sequence in order: it opens the token
' with adjust and query rights, looks up the LUID for SeShutdownPrivilege, builds a one-entry
' TOKEN_PRIVILEGES, applies it, closes the token handle, and finally calls ExitWindowsEx with the
' caller's flags. Only the ExitWindowsEx result is returned, because each earlier return code is
' overwritten in rc.
Imports System.Runtime.InteropServices


Module WindowsExitNative
    Public Declare Function OpenProcessToken Lib "advapi32.dll" (ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Int32, ByRef TokenHandle As Int32) As Int32
    Public Declare Function LookupPrivilegeValue Lib "advapi32.dll" Alias "LookupPrivilegeValueA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpSystemName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpName As String, ByRef lpLuid As tagLUID) As Int32
    Public Declare Function AdjustTokenPrivileges Lib "advapi32.dll" (ByVal TokenHandle As Int32, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Int32, ByRef PreviousState As TOKEN_PRIVILEGES, ByRef ReturnLength As Int32) As Int32
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Int32) As Int32
    Public Declare Function ExitWindowsEx Lib "user32.dll" (ByVal uFlags As Int32, ByVal dwReserved As Int32) As Int32

    Public Const TOKEN_QUERY = 8
    Public Const TOKEN_ADJUST_PRIVILEGES = 32
    Public Const SE_SHUTDOWN_NAME = "SeShutdownPrivilege"
    Public Const SE_PRIVILEGE_ENABLED = 2
    Public Structure tagLUID
        Dim LowPart As Int32
        Dim HighPart As Int32
    End Structure
    Public Structure LUID_AND_ATTRIBUTES
        Dim Luid As tagLUID
        Dim Attributes As Int32
    End Structure
    ''' <summary>
    ''' Holds exactly one LUID_AND_ATTRIBUTES inline, so it matches the native variable-length
    ''' layout only while PrivilegeCount is 1, as ExitWindowsNT sets it.
    ''' </summary>
    Public Structure TOKEN_PRIVILEGES
        Dim PrivilegeCount As Int32
        Dim Privileges As LUID_AND_ATTRIBUTES

    End Structure

    ''' <summary>
    ''' These are the values callers pass as uFlags; ExitWindowsNT hands them to ExitWindowsEx
    ''' unchanged.
    ''' </summary>
    Public Const EWX_LOGOFF As Long = 0
    Public Const EWX_SHUTDOWN As Long = 1
    Public Const EWX_REBOOT As Long = 2
    Public Const EWX_POWEROFF As Long = 8
    Public Function ExitWindowsNT(ByVal uFlags As Int32, ByVal dwReserved As Int32) As Int32
        Dim rc As Int32

        Dim myHandle As IntPtr = Process.GetCurrentProcess().Handle
        Dim TokenHandle As Int32
        rc = OpenProcessToken(myHandle, _
         TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, _
         TokenHandle)
        Dim MyID As tagLUID
        rc = LookupPrivilegeValue(Nothing, SE_SHUTDOWN_NAME, MyID)

        Dim tp, newtp As TOKEN_PRIVILEGES
        With tp
            .PrivilegeCount = 1
            .Privileges.Luid = MyID
            .Privileges.Attributes = SE_PRIVILEGE_ENABLED
        End With
        Dim ReturnLength As Int32
        ' The privilege must be enabled before ExitWindowsEx, which needs it to shut down, reboot
        ' or power off. Len(newtp) gives the size of the buffer that receives the previous state.
        rc = AdjustTokenPrivileges(TokenHandle, False, _
         tp, Len(newtp), newtp, ReturnLength)
        ' Closing the handle here does not undo the change, since the enabled privilege belongs to
        ' the token and not to the handle.
        rc = CloseHandle(TokenHandle)
        rc = ExitWindowsEx(uFlags, 0)
        Return rc
    End Function
End Module

' Locates files on disk. SCH_File asks Windows SearchPath for one name, and SCH_File_Tree returns
' the first match of a pattern in a folder or, depth-first, in its subfolders. SCH_File_List
' returns every match in one folder, with the folder prepended. The last two use VB's
' FileSystem.Dir, which keeps one shared enumeration, so a no-argument Dir() continues whichever
' pattern was started last.
Imports System.IO
Imports System.Runtime.InteropServices

Friend Module search
    Public Declare Function SearchPath Lib "KERNEL32" _
       Alias "SearchPathA" _
       (<MarshalAs(UnmanagedType.LPStr)> ByVal lpPath As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpFileName As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpExtension As String, _
        ByVal nBufferLength As Integer, _
        ByVal lpBuffer As IntPtr, _
        ByVal lpFilePart As Integer) As Int32

    ''' <summary>
    ''' Looks FN up through the Windows search order and returns the full path, or an empty string
    ''' when SearchPath returns zero, or the larger size that a path too long for the buffer needs.
    ''' </summary>
    Public Function SCH_File(ByVal FN As String) As String
        Dim lpBuffer As IntPtr = Marshal.AllocHGlobal(255)
        Dim lngX As Long, ret As Long, file_path As String
        ret = SearchPath(vbNullString, FN, vbNullString, 255, lpBuffer, lngX)
        If ret > 0 And ret < 255 Then
            file_path = Marshal.PtrToStringAnsi(lpBuffer)
        Else
            file_path = ""
        End If

        ' The unmanaged buffer is freed on both the hit and the miss path.
        Marshal.FreeHGlobal(lpBuffer)
        Return (file_path)
    End Function

    Public Function SCH_File_Tree(ByVal Path As String, ByVal FileName As String, Optional ByVal search_subDirectory As Boolean = True) As String
        Dim tmp As String
        Dim FName As String
        Dim hit As String
        Dim Dir() As String
        Dim entry As Object

        ReDim Dir(0)

        ' A trailing backslash is added so that Path + name forms a valid path.
        If Microsoft.VisualBasic.Right(Path, 1) <> "\" Then Path = Path + "\"
        tmp = FileSystem.Dir(Path + FileName)
        If tmp <> "" Then
            hit = Path + tmp
        End If

        ' hit is still Nothing when nothing matched, and VB compares Nothing equal to an empty
        ' string.
        If hit = "" And search_subDirectory = True Then
            tmp = ""
            tmp = FileSystem.Dir(Path, FileAttribute.Directory)
            While tmp <> ""
                If (FileSystem.GetAttr(Path + tmp) And FileAttribute.Directory) = FileAttribute.Directory Then

                    ' Subfolder names are collected before any recursion because the recursive Dir
                    ' calls would reset this enumeration. Each ReDim leaves the last slot empty,
                    ' so folders A and B give {A, B, ""}.
                    ReDim Preserve Dir(UBound(Dir) + 1)
                    Dir(UBound(Dir) - 1) = tmp
                End If
                tmp = FileSystem.Dir()
            End While

            For Each entry In Dir
                ' Skipping . and .. stops the search from revisiting the same folder or climbing
                ' upward.
                If (entry <> "." And entry <> "..") And entry <> "" Then
                    hit = SCH_File_Tree(Path + entry + "\", FileName, True)
                    If hit <> "" Then Exit For
                End If
            Next
        End If

        Return (hit)
    End Function

    Public Function SCH_File_List(ByVal Path As String, ByVal FileName As String) As ArrayList


        Dim FilePackfile As String
        Dim FilePackList As New ArrayList()

        If Microsoft.VisualBasic.Right(Path, 1) <> "\" Then Path = Path + "\"

        FilePackList.Clear()

        FilePackfile = FileSystem.Dir(Path + FileName)
        While FilePackfile <> ""
            FilePackList.Add(Path + FilePackfile)
            FilePackfile = FileSystem.Dir()
        End While

        Return (FilePackList)

    End Function

End Module

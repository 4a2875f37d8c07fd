''' <summary>
''' Splits and joins the paths that the commands take. The code builds them with backslashes;
''' a slash, as the host writes its own paths, counts the same.
''' </summary>
Module conv_Path

    Private Function LastYen(ByVal fnc As String) As Integer
        Return Math.Max(InStrRev(fnc, "\"), InStrRev(fnc, "/"))
    End Function

    ''' <summary>
    ''' The path without its extension: "C:\a\b.txt" gives "C:\a\b".
    ''' </summary>
    Public Function Div_F_K(ByVal fnc As String) As String
        Dim xx As Integer = InStrRev(fnc, ".")
        If xx > LastYen(fnc) Then Return Left(fnc, xx - 1)
        Return fnc
    End Function

    ''' <summary>
    ''' The folder part without the last backslash: "C:\a\b.txt" gives "C:\a".
    ''' </summary>
    Public Function Div_D_F_D(ByVal fnc As String) As String
        Return Left(fnc, Math.Max(LastYen(fnc) - 1, 0))
    End Function

    ''' <summary>
    ''' The file name with its extension: "C:\a\b.txt" gives "b.txt".
    ''' </summary>
    Public Function Div_D_F_F(ByVal fnc As String) As String
        Return Mid(fnc, LastYen(fnc) + 1)
    End Function

    ''' <summary>
    ''' Mode 0 takes the surrounding double quotes off: """C:\a b""" gives "C:\a b".
    ''' </summary>
    Public Function C34Chk(ByVal fnc As String, ByVal N As Integer) As String
        If Len(fnc) > 1 And Left(fnc, 1) = Chr(34) And Right(fnc, 1) = Chr(34) Then Return Mid(fnc, 2, Len(fnc) - 2)
        Return fnc
    End Function

    ''' <summary>
    ''' The folder with one trailing backslash; an empty folder stays empty.
    ''' </summary>
    Public Function P_Yen(ByVal fnc As String) As String
        If fnc <> "" And LastYen(fnc) <> Len(fnc) Then fnc &= "\"
        Return fnc
    End Function

    ''' <summary>
    ''' "WIN" gives the Windows folder and "SYS" the system folder, as the host reports them.
    ''' </summary>
    Public Function GDN(ByVal fnc As String) As String
        If fnc = "WIN" Then Return Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        Return Environment.SystemDirectory
    End Function

End Module

''' <summary>
''' The program's name and folder, read from this assembly as SetTitle reads its version.
''' </summary>
Public NotInheritable Class App

    Public Shared Function ProductName() As String
        Return FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).ProductName
    End Function

    Public Shared Function Path() As String
        Return Div_D_F_D(Reflection.Assembly.GetExecutingAssembly.Location)
    End Function

End Class

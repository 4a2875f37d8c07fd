Public Class Probe
    <Fact>
    Public Sub Run()
        Dim p As Running = Running.Start(Running.Started)
        Dim d As String = p.Folder
        Dim cmds() As String = File.ReadAllLines("/tmp/probe.txt")
        Dim sb As New Text.StringBuilder
        For Each c As String In cmds
            c = c.Replace("$DIR", d)
            Dim a As String
            Try
                a = If(c.StartsWith("!"), p.Reports(c.Substring(1)), p.Type(c))
            Catch ex As Exception
                a = "EXC " & ex.ToString.Substring(0, 600)
            End Try
            sb.AppendLine(c & "  =>  " & a & "  |dialog: " & p.Dialog())
        Next
        File.WriteAllText("/tmp/probe.out", sb.ToString)
    End Sub
End Class

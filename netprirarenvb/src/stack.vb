''' <summary>
''' Keeps a module-wide last-in-first-out stack of Doubles in a Collection that setStack creates
''' lazily and that is set to Nothing once it is emptied or cleared.
''' </summary>
Friend Module stack
    Dim stackItems As Collection

    Public Function getStack() As Double
        Dim c As Integer
        Dim r As Double

        c = stackItems.Count
        ' Collection is 1-based, so index Count is the top.
        r = stackItems.Item(c)
        stackItems.Remove(c)

        If stackItems.Count = 0 Then
            stackItems = Nothing
        End If
        Return (r)
    End Function

    Public Sub setStack(ByVal Num As Double)
        If stackItems Is Nothing Then stackItems = New Collection()
        stackItems.Add(Num)
    End Sub

    Public Function chkStack()
        On Error Resume Next
        chkStack = stackItems.Count
        On Error GoTo 0
    End Function

    Public Sub clearStack()
        stackItems = Nothing
    End Sub

End Module

Module ReversePolishNotation

	Function calcRPN(ByVal strRPN As String, ByRef ERR As Integer) As Double
		ERR = 0
		If strRPN = Nothing Then
			ERR = 3                                               '式が空である
		Else
			' Tokens are split on single spaces, so two spaces in a row give an empty token, which
			' ends with error 4.
			Dim items() As String = Split(strRPN, " ")
			Dim d1, d2, d3 As Double
			Dim item As String
			For Each item In items
				Select Case item
					Case "+", "-", "*", "/", "^"
						If chkStack() < 2 Then
							ERR = 1                                  '数値の数が足りません
							Exit For
						End If
						d1 = getStack()
						' d1 is popped first and is the right operand: "8 2 -" gives 6.
						d2 = getStack()
						Select Case item
							Case "+" : d3 = d2 + d1
							Case "-" : d3 = d2 - d1
							Case "*" : d3 = d2 * d1
							Case "/" : d3 = d2 / d1
							Case "^" : d3 = d2 ^ d1
						End Select
						setStack(d3)
					Case Else
						If IsNumeric(item) Then
							setStack(CDbl(item))
						Else
							ERR = 4                                  '許可された文字以外の文字を検出
							Exit For
						End If
				End Select
			Next
		End If
        ' More than one value left gives error 2 and replaces any earlier code. On any error the
        ' shared stack is cleared so the next expression starts empty.
        If chkStack() > 1 Then ERR = 2 '演算子の数が足りません 
        If ERR = 0 Then
            calcRPN = getStack()
        Else
            clearStack()
        End If
    End Function
    ''' <summary>
    ''' RPNのエラーコードから文字列へ
    ''' </summary>
    ''' <param name="ERR">エラーコード</param>
    Function getErrString(ByVal ERR As Integer) As String
        Dim errstr As String = ""
        Select Case ERR
            Case 0 : errstr = "エラーはありません"
            Case 1 : errstr = "数値の数が足りません"
            Case 2 : errstr = "演算子の数が足りません"
            Case 3 : errstr = "式が空です"
            Case 4 : errstr = "式に不正な文字が含まれています"
        End Select
        Return errstr
    End Function
End Module

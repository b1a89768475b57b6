''' <summary>
''' Evaluates a string holding at most one binary operation, splitting it at the first operator
''' found and returning 0 when either side is not numeric.
''' </summary>
Module Module_Strings

    ''' <summary>
    ''' Operators are tried in the order +, -, *, /; "2+3*4" returns 0 because "3*4" is not numeric.
    ''' </summary>
    Public Function ValueOfTwoString(ByVal s As String) As Double
        '先頭から掛けてゆく仮定

        Dim results As Double
        Dim str1 As String
        Dim str2 As String
        If InStr(s, "+") Then   '足し算
            str1 = Mid(s, 1, InStr(s, "+") - 1)
            str2 = Mid(s, InStr(s, "+") + 1)
            If IsNumeric(str1) And IsNumeric(str2) Then
                results = Val(str1) + Val(str2)
            Else
                results = 0
            End If
        ElseIf InStr(2, s, "-") And Not s Like "*[*/]-*" Then   '先頭と「*」「/」の後の「-」は符号
            str1 = Mid(s, 1, InStr(2, s, "-") - 1)
            str2 = Mid(s, InStr(2, s, "-") + 1)
            If IsNumeric(str1) And IsNumeric(str2) Then
                results = Val(str1) - Val(str2)
            Else
                results = 0
            End If
        ElseIf InStr(s, "*") Then
            str1 = Mid(s, 1, InStr(s, "*") - 1)
            str2 = Mid(s, InStr(s, "*") + 1)
            If IsNumeric(str1) And IsNumeric(str2) Then
                results = Val(str1) * Val(str2)
            Else
                results = 0
            End If
        ElseIf InStr(s, "/") Then
            str1 = Mid(s, 1, InStr(s, "/") - 1)
            str2 = Mid(s, InStr(s, "/") + 1)
            ' A zero divisor returns 0 rather than dividing.
            If IsNumeric(str1) And IsNumeric(str2) And Val(str2) <> 0 Then
                results = Val(str1) / Val(str2)
            Else
                results = 0
            End If
        Else
            results = Val(s)
        End If
        ValueOfTwoString = results
    End Function
End Module

' Evaluates a typed arithmetic expression made of decimal numbers, the operators ^ / * - +, signs
' and parentheses, and returns the result as text. TextCalculator removes spaces and then scans
' the expression one character at a time. Each character goes through numericAns, signAns and
' pOperator, which check the syntax and split the expression into two strings: the numbers, and
' the operator and parenthesis tokens, each item followed by a space. Evaluation repeatedly takes
' the innermost parenthesis range and applies each operator in the fixed order ^ / * - +. Each
' result is spliced back into both strings until no tokens remain. Every helper resets the shared
' stop code on entry, so the caller must check it after each call.
Imports System.Math
Module modCalc
    ''' <summary>
    ''' Stop code shared by all helpers: 0 means continue, 1 is a syntax error found while scanning,
    ''' 2 is unbalanced left parentheses and 3 is an arithmetic failure; any nonzero value makes the
    ''' caller abandon evaluation.
    ''' </summary>
    Private m_StopCalc As Integer
    ''' <summary>
    ''' Text of the last error passed to ShowCalcError; TextCalculator reports success only when
    ''' this is still empty at the end.
    ''' </summary>
    Private m_msgOut As String
    ''' <summary>
    ''' When True, ShowCalcError records errors without showing a message box; TextCalculator sets
    ''' it from bSilent on every call.
    ''' </summary>
    Private m_bSilent As Boolean

    ''' <summary>
    ''' Message texts for ShowCalcError; where one contains [#1] or [#2], the caller passes it to
    ''' Replacement together with that marker and the offending character or number.
    ''' </summary>
    Private Const sMsg1 As String = "Empty numeric expression"
    Private Const sMsg2 As String = "Error: space between numbers"
    Private Const sMsg3 As String = "Error: Left parenthesis '(' after the digit "
    Private Const sMsg4 As String = "Error: Too large number takes part in the expression"
    Private Const sMsg5 As String = "Error: Raising the number [#1] to the number [#2]"
    Private Const sMsg6 As String = "Error: Too large number from exponentiation"
    Private Const sMsg7 As String = "Error: Division by zero"
    Private Const sMsg8 As String = "Error:  Too large number from division"
    Private Const sMsg9 As String = "Error:  Too large number from multiplication"
    Private Const sMsg10 As String = "Error: Too large number from subtraction"
    Private Const sMsg11 As String = "Error: Too large number from addition"
    Private Const sMsg12 As String = "Error: The operand [#1] at the end of the expression"
    Private Const sMsg13 As String = "Error: The operand [#1] at the beginning of the expression"
    Private Const sMsg14 As String = "Error: The operand [#1] after [#2]"
    Private Const sMsg15 As String = "Error: Right parenthesis ')' after the operand [#1]"
    Private Const sMsg16 As String = "Error: Equality symbol '=' after the operand [#1]"
    Private Const sMsg17 As String = "Error: Equality symbol '=' before the end of the expression "
    Private Const sMsg18 As String = "Error: Left parenthesis '(' at the end of the expression "
    Private Const sMsg19 As String = "Error: Operand [#1] after [#2]"
    Private Const sMsg20 As String = "Error: Right parenthesis ')' after [#2]"
    Private Const sMsg21 As String = "Error: Equality symbol '=' after the operand [#2]"
    Private Const sMsg22 As String = "Error: Right parenthesis ')' at the begging of the expression "
    Private Const sMsg23 As String = "Error: Digit [#1] after right parenthesis ')'"
    Private Const sMsg24 As String = "Error: Dot'.' after right parenthesis ')'"
    Private Const sMsg25 As String = "Error: More right parentheses (than left) in the expression"
    Private Const sMsg26 As String = "Text calculator"
    Private Const sMsg27 As String = "Error: Only one operand in the expression "
    Private Const sMsg28 As String = "Error: [#1] after [#2]"
    Private Const sMsg29 As String = "Error: Operand [#1] at the end of the expression"
    Private Const sMsg30 As String = "Error: Left parenthesis '(' after right parenthesis ')'"
    Private Const sMsg31 As String = "Error: Second decimal point '.' in the number [#1]"
    Private Const sMsg32 As String = "Error: More left parentheses (than right) in the expression"

    ''' <summary>
    ''' Deletes every empty pair token "( ) " from the operator string, which is what a group
    ''' becomes once all its operators are evaluated. The four branches cover a pair that is the
    ''' whole string, at the start, at the end or in the middle. The search repeats after each
    ''' removal, so nested empties such as "( ( ) ) " collapse completely.
    ''' </summary>
    Private Sub clearparentheses(ByRef x As String)
        On Error GoTo Err_Renamed
        Dim plc As Integer
        plc = InStr(x, "( ) ")
        Do While plc
            If Len(x) = 4 Then
                x = "" : Exit Do
            Else
                If plc = 1 Then
                    x = Mid(x, 5, Len(x))
                Else
                    ' The pair ends the string when its trailing space is the last character, for
                    ' example plc 5 in a string of length 8.
                    If plc + 3 = Len(x) Then
                        x = Mid(x, 1, Len(x) - 4)
                    Else
                        x = Mid(x, 1, plc - 1) & Mid(x, plc + 4, Len(x))
                    End If
                End If
            End If
            plc = InStr(x, "( ) ")
        Loop
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub clearparentheses", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Replaces the text of two adjacent operands in the number string with their result.
    ''' firstnumberposition is where the left operand starts, and spaceposition is the space after
    ''' the right operand. For "2 3 4 " with first 3, space 6 and result "12", the output is "2 12
    ''' ". When the two operands were the whole string, the result replaces it with no trailing
    ''' space.
    ''' </summary>
    Private Sub Decstituteresult(ByRef firstnumberposition As Integer, ByRef spaceposition As Integer, ByRef result As String, ByRef num As String)
        On Error GoTo Err_Renamed
        If firstnumberposition = 1 Then
            If spaceposition = Len(num) Then
                num = result
            Else
                ' Taking Mid from spaceposition keeps the separator space before the numbers that
                ' follow.
                num = result & Mid(num, spaceposition, Len(num))
            End If
        Else
            If spaceposition = Len(num) Then
                num = Mid(num, 1, firstnumberposition - 1) & result & " "
            Else
                num = Mid(num, 1, firstnumberposition - 1) & result & Mid(num, spaceposition, Len(num))
            End If
        End If
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub Decstituteresult", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Removes the two-character token (operator plus its space) at operandposition after its
    ''' operands have been combined. boundright is reduced by 2 so it still marks the same closing
    ''' parenthesis, or the new end of the range, for the caller's loop.
    ''' </summary>
    Private Sub extractoperand(ByRef operandposition As Integer, ByRef boundright As Integer, ByRef oper As String)
        On Error GoTo Err_Renamed
        If Len(oper) = 2 Then
            oper = ""
        Else
            If operandposition = 1 Then
                oper = Mid(oper, 3, Len(oper))
            Else
                If operandposition = Len(oper) Then
                    oper = Mid(oper, 1, Len(oper) - 2)
                Else
                    oper = Mid(oper, 1, operandposition - 1) & Mid(oper, operandposition + 2, Len(oper))
                End If
            End If
        End If
        boundright = boundright - 2
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub extractoperand", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Finds the innermost range to evaluate next. boundright is the first ')' and boundleft is the
    ''' last '(' before it, so the range holds no other parentheses; "( ( + ) * ) " gives 3 and 7.
    ''' Without any ')', the whole string from 1 to its length is used.
    ''' </summary>
    Private Sub findbounds(ByRef boundleft As Integer, ByRef boundright As Integer, ByRef x As String)
        Dim bl As Integer
        On Error GoTo Err_Renamed
        boundright = InStr(x, ")")
        If boundright Then
            boundleft = InStr(x, "(")
            ' The loop stops at the first '(' past boundright, or when InStr returns 0, leaving bl
            ' at the last '(' before the ')'.
            Do While boundleft And boundleft < boundright
                bl = boundleft
                boundleft = InStr(boundleft + 1, x, "(")
            Loop
            boundleft = bl
        Else 'no parentheses
            boundleft = 1
            boundright = Len(x)
        End If
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub findbounds", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the first position of operchar at or after boundleft. It returns 0 when there is
    ''' none or when the first one lies beyond boundright, so operators outside the current range
    ''' are never taken.
    ''' </summary>
    Private Sub findoperand(ByRef x As String, ByRef boundleft As Integer, ByRef boundright As Integer, ByRef operchar As String, ByRef operandposition As Integer)
        On Error GoTo Err_Renamed
        operandposition = InStr(boundleft, x, operchar)
        If operandposition > boundright Then
            operandposition = 0
        End If
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub findoperand", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Locates the two numbers an operator token applies to. Each token takes two characters, so
    ''' (operandposition - 1) / 2 counts the tokens before the operator. Subtracting the parenthesis
    ''' tokens among them leaves the count of earlier operators, which equals the index of the left
    ''' operand in the number string. The routine then skips that many spaces and records where both
    ''' operands start, their lengths and the closing space.
    ''' </summary>
    Private Sub findtwonumbers(ByRef operandposition As Integer, ByRef firstnumberposition As Integer, ByRef secondnumberposition As Integer, ByRef spaceposition As Integer, ByRef lengthfirst As Integer, ByRef lengthsecond As Integer, ByRef oper As String, ByRef num As String)
        Dim leftpars, i, paroper As Integer
        On Error GoTo Err_Renamed
        firstnumberposition = 0
        secondnumberposition = 0
        leftpars = 0
        spaceposition = 0
        paroper = operandposition - 2

        ' Counts both '(' and ')' characters before the operator; the spaces between tokens never
        ' match.
        Do While paroper > 0
            If Mid(oper, paroper, 1) = "(" Or Mid(oper, paroper, 1) = ")" Then leftpars = leftpars + 1
            paroper = paroper - 1
        Loop

        ' For "( + ) * " and the '+' at 3, one '(' precedes it, so i = (3 - 1 - 2) / 2 = 0 and the
        ' left operand is the first number; for "+ * " and the '*' at 3, i = 1, so it is the
        ' second.
        i = CInt((operandposition - 1 - leftpars * 2) / 2)
        Do While i
            spaceposition = InStr(spaceposition + 1, num, " ")
            i = i - 1
        Loop
        firstnumberposition = spaceposition + 1
        ' With "2 3 4 " and i = 1: the first operand starts at 3, the second at 5, the closing
        ' space is at 6, and both lengths are 1.
        secondnumberposition = InStr(firstnumberposition, num, " ") + 1
        spaceposition = InStr(secondnumberposition, num, " ")
        lengthfirst = secondnumberposition - firstnumberposition - 1
        lengthsecond = spaceposition - secondnumberposition
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub findtwonumbers", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Removes all spaces from sen in place and records in symbplace the original position of each
    ''' kept character, indexed by its new position. It fails with the space error when a digit or
    ''' '.' follows another digit or '.' across spaces, as in "12 3". Spaces next to operators are
    ''' allowed. On failure, place receives the compacted index of the offending character.
    ''' </summary>
    Private Sub ignorespaces(ByRef sen As String, ByRef place As Integer, ByRef symbplace() As Integer)
        On Error GoTo Err_Renamed
        If Len(sen) = 0 Then Exit Sub
        Dim ch, s As String
        Dim index, i, iswhite, isdigit As Integer
        index = 1
        s = ""
        isdigit = 0
        iswhite = 0
        m_StopCalc = 0
        place = 0
        For i = 1 To Len(sen)
            ch = Mid(sen, i, 1)
            If ch <> " " Then
                symbplace(index) = i
                ' And binds tighter than Or, so this reads as a digit or a '.'.
                If ch <= "9" And ch >= "0" Or ch = "." Then

                    ' isdigit means the previous kept character was numeric; iswhite means at
                    ' least one space came after it.
                    If isdigit = 1 And iswhite = 1 Then
                        s = sMsg2
                        ShowCalcError(s) : s = ""
                        m_StopCalc = 1
                        place = index
                        Exit Sub
                    End If
                    isdigit = 1
                Else
                    isdigit = 0
                End If
                index = index + 1
                s = s & ch
                iswhite = 0
            Else
                iswhite = 1
            End If
        Next i
        sen = s : s = ""
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub ignorespaces", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Evaluates every occurrence of one operator inside boundleft..boundright, leftmost first, so
    ''' equal operators group left to right: "2^3^2" gives 64. Each step finds the token, locates
    ''' its operands, computes the result, then removes the token and splices the result in, keeping
    ''' both strings aligned. nomoreoperands is set once the range has shrunk to two characters or
    ''' fewer.
    ''' </summary>
    Private Sub makealgebra(ByRef boundleft As Integer, ByRef boundright As Integer, ByRef operchar As String, ByRef nomoreoperands As Integer, ByRef oper As String, ByRef num As String)
        Dim dostuff, operandposition, maxoperation As Integer
        Dim firstnumberposition, secondnumberposition, spaceposition, lengthfirst, lengthsecond As Integer
        Dim result As String = ""
        On Error GoTo Err_Renamed
        nomoreoperands = 0
        dostuff = 1
        operandposition = 0
        maxoperation = 0
        m_StopCalc = 0
        Do While dostuff > 0

            findoperand(oper, boundleft, boundright, operchar, operandposition)
            If operandposition = 0 Then dostuff = 0 : Exit Do
            maxoperation = maxoperation + 1
            findtwonumbers(operandposition, firstnumberposition, secondnumberposition, spaceposition, lengthfirst, lengthsecond, oper, num)
            operatetwonumbers(firstnumberposition, secondnumberposition, lengthfirst, lengthsecond, operandposition, result, oper, num)
            ' On an arithmetic failure the strings are not changed, and the stop code stays set
            ' for TextCalculator.
            If m_StopCalc Then Exit Sub
            extractoperand(operandposition, boundright, oper)
            Decstituteresult(firstnumberposition, spaceposition, result, num)
            ' Two characters or fewer means only "( ) " or one last operator token remains, for
            ' example bounds 1 and 3; the outer loop then clears the pair and rescans.
            If boundright - boundleft <= 2 Then
                nomoreoperands = 1 : dostuff = 0 : Exit Do
            End If
        Loop
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub makealgebra", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets answer to 1 when c is a digit or '.', so TextCalculator adds it to the current number.
    ''' A digit or '.' directly followed by '(', as in "2(3)", stops with code 1.
    ''' </summary>
    Private Sub numericAns(ByRef c As String, ByRef answer As Integer, ByRef num As String, ByRef posit As Integer, ByRef length As Integer, ByRef sen As String)
        On Error GoTo Err_Renamed
        Dim i As Short
        Dim s As String
        answer = 0 : m_StopCalc = 0
        i = Asc(c)
        ' 48 to 57 are the ASCII digits and 46 is '.'.
        If i <= 57 And i >= 48 Or i = 46 Then

            If posit < length Then
                If Asc(Mid(sen, posit + 1, 1)) = 40 Then
                    s = sMsg3 & c
                    ShowCalcError(s)
                    m_StopCalc = 1
                    Exit Sub
                End If
            End If
            answer = 1

        End If

        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub numericAns", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Parses both operands with Val, applies the operator character at operandposition, and
    ''' returns the result as text. Failures set stop code 3 and show a message: an infinite
    ''' operand, a negative base with a fractional exponent, division by zero, or an infinite or NaN
    ''' result.
    ''' </summary>
    Private Sub operatetwonumbers(ByRef firstnumberposition As Integer, ByRef secondnumberposition As Integer, ByRef lengthfirst As Integer, ByRef lengthsecond As Integer, ByRef operandposition As Integer, ByRef result As String, ByRef oper As String, ByRef num As String)
        Dim c, d As String
        Dim numfirst, numsecond, sss As Double
        On Error GoTo Err_Renamed
        m_StopCalc = 0
        ' This replaces the handler set above, so runtime errors in the arithmetic go to Err1,
        ' which sets stop code 3, beeps and continues.
        On Error GoTo Err1

        numfirst = Val(Mid(num, firstnumberposition, lengthfirst))
        numsecond = Val(Mid(num, secondnumberposition, lengthsecond))
        If Double.IsInfinity(numfirst) Or Double.IsInfinity(numsecond) Then m_StopCalc = 3
        If m_StopCalc = 3 Then
            d = sMsg4
            ShowCalcError(d) : GoTo Exit_Renamed
        End If

        c = Mid(oper, operandposition, 1)
        On Error GoTo Err1
        If c = "^" Then

            ' A negative base with a non-integer exponent, such as (-8)^0.5, is
            ' rejected before computing.
            If numfirst < 0 And numsecond <> Int(numsecond) Then
                Dim a1, a2 As String
                a1 = Str(numfirst) : a2 = Str(numsecond)
                d = sMsg5
                Replacement(d, "[#1]", a1)
                Replacement(d, "[#2]", a2)
                ShowCalcError(d)
                a1 = "" : a2 = ""
                m_StopCalc = 3

                GoTo Exit_Renamed
            End If
            sss = numfirst ^ numsecond
            If Double.IsInfinity(sss) Or Double.IsNaN(sss) Then m_StopCalc = 3
            If m_StopCalc = 3 Then
                d = sMsg6 : ShowCalcError(d) : GoTo Exit_Renamed
            End If
        Else
            If c = "/" Then

                ' Checked explicitly because dividing a Double by zero gives infinity or NaN
                ' instead of raising an error.
                If numsecond = 0 Then
                    d = sMsg7 : ShowCalcError(d) : m_StopCalc = 3 : GoTo Exit_Renamed
                End If
                sss = numfirst / numsecond
                If Double.IsInfinity(sss) Or Double.IsNaN(sss) Then m_StopCalc = 3
                If m_StopCalc = 3 Then
                    d = sMsg8 : ShowCalcError(d) : GoTo Exit_Renamed
                End If

            Else
                If c = "*" Then
                    sss = numfirst * numsecond
                    If Double.IsInfinity(sss) Or Double.IsNaN(sss) Then m_StopCalc = 3
                    If m_StopCalc = 3 Then
                        d = sMsg9 : ShowCalcError(d) : GoTo Exit_Renamed
                    End If
                Else
                    If c = "-" Then
                        sss = numfirst - numsecond
                        If Double.IsInfinity(sss) Or Double.IsNaN(sss) Then m_StopCalc = 3
                        If m_StopCalc = 3 Then
                            d = sMsg10 : ShowCalcError(d) : GoTo Exit_Renamed
                        End If

                    Else
                        If c = "+" Then
                            sss = numfirst + numsecond
                            If Double.IsInfinity(sss) Or Double.IsNaN(sss) Then m_StopCalc = 3
                            If m_StopCalc = 3 Then
                                d = sMsg11 : ShowCalcError(d) : GoTo Exit_Renamed
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' Str uses '.' as the decimal separator, which Val expects when this text is read back as
        ' an operand; the leading space Str gives non-negative numbers is then cut.
        result = Str(sss)
        If Mid(result, 1, 1) = " " Then
            result = Mid(result, 2, Len(result))
        End If
Exit_Renamed:
        On Error Resume Next
        Exit Sub
Err1:
        m_StopCalc = 3
        LibApi.Beep() : Resume Next
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub operatetwonumbers", "modCalc.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Checks an operator, '=', '(' or ')' against its neighbours and sets answer to 1 when the
    ''' character should become a token. Binary operators may not end the expression or be followed
    ''' by another operator, ')' or '='. They may start it only as '+' or '-' before '('. '(' may
    ''' not be last or be followed by '*', '/', '^', ')' or '='. ')' may not start the expression or
    ''' be followed by a digit, '.' or '('.
    ''' </summary>
    Private Sub pOperator(ByRef c As String, ByRef answer As Integer, ByRef oper As String, ByRef num As String, ByRef posit As Integer, ByRef length As Integer, ByRef sen As String, ByRef leftpar As Integer, ByRef rightpar As Integer)
        Dim i As Short
        Dim d, e, s As String
        On Error GoTo Err_Renamed
        answer = 0
        m_StopCalc = 0
        i = Asc(c)
        ' 43, 45, 47, 94 and 42 are the ASCII codes of '+', '-', '/', '^' and '*'.
        If i = 43 Or i = 45 Or i = 47 Or i = 94 Or i = 42 Then
            If posit = length Then
                d = sMsg12
                Replacement(d, "[#1]", c)
                ShowCalcError(d)
                m_StopCalc = 1
                GoTo SetAnswer
            Else
                If posit = 1 Then
                    If (i = 43 Or i = 45) And (posit < length) Then
                        If Mid(sen, posit + 1, 1) = "(" Then
                            ' A leading sign before '(' becomes a binary operator on an inserted 0
                            ' operand, so "-(2)" is computed as 0 - (2).
                            num = num & "0 "
                            GoTo SetAnswer
                        End If
                    End If
                    d = sMsg13
                    Replacement(d, "[#1]", c)
                    ShowCalcError(d)
                    m_StopCalc = 1
                    GoTo SetAnswer
                End If
                Dim j As Integer
                j = Asc(Mid(sen, posit + 1, 1))
                If j = 43 Or j = 45 Or j = 47 Or j = 94 Or j = 42 Then
                    d = sMsg14
                    Replacement(d, "[#1]", Mid(sen, posit + 1, 1))
                    Replacement(d, "[#2]", c)
                    ShowCalcError(d)
                    m_StopCalc = 1
                    GoTo SetAnswer
                Else
                    If j = 41 Then
                        d = sMsg15
                        Replacement(d, "[#1]", c)
                        ShowCalcError(d)
                        m_StopCalc = 1
                        GoTo SetAnswer
                    Else
                        If j = 61 Then
                            d = sMsg16
                            Replacement(d, "[#1]", c)
                            ShowCalcError(d)
                            m_StopCalc = 1
                            GoTo SetAnswer
                        Else
                            ' A sign between two '(' gets the same 0 operand, so "(-(3))" is
                            ' computed as (0 - (3)).
                            If j = 40 And (i = 43 Or i = 45) Then
                                If Mid(sen, posit - 1, 1) = "(" Then
                                    num = num & "0 "
                                    GoTo SetAnswer
                                End If
                            End If
                        End If
                    End If
                End If

            End If

            answer = 1 : Exit Sub
        End If
        ' '=' is accepted only as the last character; it falls through to SetAnswer, becomes a
        ' token, and TextCalculator drops it before evaluation.
        If i = 61 Then
            If posit <> length Then
                d = sMsg17
                ShowCalcError(d)
                m_StopCalc = 1
            End If
        Else
            If i = 40 Then
                If posit = length Then
                    d = sMsg18
                    ShowCalcError(d)
                    m_StopCalc = 1
                    GoTo SetAnswer
                Else
                    Dim k As Integer
                    k = Asc(Mid(sen, posit + 1, 1))
                    If k = 42 Or k = 47 Or k = 94 Then
                        d = sMsg19
                        Replacement(d, "[#1]", Mid(sen, posit + 1, 1))
                        Replacement(d, "[#2]", c)
                        ShowCalcError(d)
                        m_StopCalc = 1
                        GoTo SetAnswer
                    Else
                        If k = 41 Then
                            d = sMsg20
                            Replacement(d, "[#2]", c)
                            ShowCalcError(d)
                            m_StopCalc = 1
                            GoTo SetAnswer
                        Else
                            If k = 61 Then
                                d = sMsg21
                                Replacement(d, "[#2]", c)
                                ShowCalcError(d)
                                m_StopCalc = 1
                                GoTo SetAnswer
                            End If
                        End If
                    End If

                    leftpar = leftpar + 1
                    answer = 1 : Exit Sub
                End If
            Else
                If i = 41 Then
                    If posit = 1 Then
                        s = sMsg22
                        ShowCalcError(s)
                        m_StopCalc = 1
                    Else
                        If posit < length Then
                            Dim k As Integer
                            k = Asc(Mid(sen, posit + 1, 1))
                            If k >= 48 And k <= 57 Then
                                d = sMsg23
                                Replacement(d, "[#1]", Chr(k))
                                ShowCalcError(d)
                                m_StopCalc = 1
                                GoTo SetAnswer
                            Else
                                If k = 46 Then
                                    s = sMsg24
                                    ShowCalcError(s)
                                    m_StopCalc = 1
                                    GoTo SetAnswer
                                Else
                                    If k = 40 Then
                                        s = sMsg30
                                        ShowCalcError(s)
                                        m_StopCalc = 1
                                        GoTo SetAnswer
                                    End If
                                End If
                            End If
                        End If

                        ' Counting in scan order catches a ')' with no earlier '(' as soon as it
                        ' appears.
                        rightpar = rightpar + 1
                        If rightpar > leftpar Then
                            e = sMsg25
                            ShowCalcError(e) : e = ""
                            m_StopCalc = 1
                        End If

                    End If
                Else
                    ' Characters that are not operators or parentheses, such as letters, leave
                    ' answer at 0 and are added to neither string.
                    Exit Sub
                End If
            End If
        End If
SetAnswer:
        answer = 1
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub pOperator", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Records h as the current error and shows it in a message box with the calculator caption,
    ''' unless silent mode is on or h is empty.
    ''' </summary>
    Private Sub ShowCalcError(ByRef h As String)
        On Error GoTo Err_Renamed
        If h <> "" And m_bSilent = False Then MsgBox(h, , sMsg26)
        m_msgOut = h
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub ShowCalcError", "modCalc.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Decides whether '+' or '-' is the sign of a number rather than a binary operator; answer 1
    ''' makes TextCalculator start the number with it. It is a sign when it is first, or follows
    ''' '(', and the next character is a digit or other non-operator. Before '(' it returns 0 so
    ''' pOperator handles it. A sign that stands alone, ends the text, or precedes an operator, ')'
    ''' or '=' is a syntax error.
    ''' </summary>
    Private Sub signAns(ByRef c As String, ByRef answer As Integer, ByRef num As String, ByRef posit As Integer, ByRef length As Integer, ByRef sen As String)
        Dim ds As Short
        Dim e, s As String
        Dim k As Integer
        Dim ec As String = ""
        On Error GoTo Err_Renamed
        answer = 0 : m_StopCalc = 0
        ds = Asc(c)
        If ds = 43 Or ds = 45 Then
            If posit = 1 Then
                If posit = length Then
                    s = sMsg27
                    ShowCalcError(s)
                    m_StopCalc = 1
                Else
                    e = Mid(sen, posit + 1, 1)
                    k = Asc(e)
                    If k = 94 Or k = 47 Or k = 42 Or k = 43 Or k = 45 Or k = 41 Or k = 61 Then

                        ec = sMsg28
                        Replacement(ec, "[#1]", e)
                        Replacement(ec, "[#2]", c)
                        ShowCalcError(ec)
                        m_StopCalc = 1
                    Else
                        If k = 40 Then
                            Exit Sub
                        End If

                        answer = 1
                    End If
                End If
            Else
                If posit = length Then
                    ec = sMsg29
                    Replacement(ec, "[#1]", c)
                    ShowCalcError(ec)
                    m_StopCalc = 1
                Else
                    e = Mid(sen, posit + 1, 1)
                    k = Asc(e)
                    If k = 94 Or k = 47 Or k = 42 Or k = 43 Or k = 45 Or k = 41 Or k = 61 Then
                        ec = sMsg28
                        Replacement(ec, "[#1]", e)
                        Replacement(ec, "[#2]", c)
                        ShowCalcError(ec)
                        m_StopCalc = 1
                    Else
                        If k = 40 Then
                            Exit Sub
                        End If
                        Dim ebf As String
                        Dim ebi As Integer
                        ' In "(-3)" the '-' follows '(' and becomes part of "-3"; in "2-3" the
                        ' previous character is '2', so it is left to pOperator as subtraction.
                        ebf = Mid(sen, posit - 1, 1) : ebi = Asc(ebf)
                        If ebi = 40 Then answer = 1 Else Exit Sub

                    End If
                End If
            End If
        End If
        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub signAns", "modCalc.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Evaluates sText and returns True with the result in sResult, or False with the error text in
    ''' sError; bSilent suppresses message boxes. Blank input fails with the empty-expression
    ''' message. One trailing '=' is dropped before parsing.
    ''' </summary>
    Function TextCalculator(ByVal sText As String, ByRef sResult As String, ByVal bSilent As Boolean, ByRef sError As String) As Boolean
        Dim place, leftpar, rightpar, nomoreoperands As Integer
        Dim posit, in1, sw1, sw2 As Integer, ss As String, c As String, d As String
        Dim e, f, g As String, answer, boundright, boundleft As Integer
        Dim dictionary(5) As String
        On Error GoTo ErrHandler
        m_msgOut = "" : m_bSilent = bSilent : sError = ""
        If Trim(sText) = "" Then sResult = "" : place = 0 : _
        sError = sMsg1 : Return False

        c = sText
        If Right(c, 1) = "=" Then c = Mid(c, 1, Len(c) - 1)
        d = "" : e = "" : f = ""
        leftpar = 0 : rightpar = 0 : m_StopCalc = 0

        ' The array order is the precedence: each parenthesis range is reduced by ^ first, then /,
        ' *, - and +.
        dictionary(1) = "^"
        dictionary(2) = "/"
        dictionary(3) = "*"
        dictionary(4) = "-"
        dictionary(5) = "+"

        in1 = Len(c)
        ' One slot per original character is enough for every compacted index ignorespaces
        ' records.
        Dim symbplace(in1) As Integer
        ignorespaces(c, posit, symbplace)
        in1 = Len(c)
        If m_StopCalc Then place = posit : GoTo Err_Renamed
        place = 1
        If in1 = 0 Then GoTo Zero

        ' The scan builds d, the numbers each followed by a space, and e, the tokens each followed
        ' by a space; "2+3*4" yields d = "2 3 4 " and e = "+ * ". f holds the number being read.
        Do While place <= in1
            ss = Mid(c, place, 1)
            numericAns(ss, answer, d, place, in1, c)
            If m_StopCalc Then GoTo Err_Renamed
            If answer Then
                ' A nonzero InStr means the number being read already has a '.', so a second one
                ' is rejected.
                If ss = "." And InStr(f, ".") Then
                    Dim m1, m2, m3 As String
                    m1 = sMsg31
                    m2 = "[#1]"
                    m3 = Trim(Str(f))
                    Replacement(m1, m2, m3)
                    ShowCalcError(m1)
                    m_StopCalc = 1
                    GoTo Err_Renamed
                End If

                f = f & ss
                ' The last character must close the number itself, because no later operator will.
                If place = in1 Then d = d & f & " "
            Else
                ' Any non-numeric character first closes the pending number.
                If f <> "" Then d = d & f & " " : f = ""
                signAns(ss, answer, d, place, in1, c)
                If m_StopCalc Then GoTo Err_Renamed
                If answer Then
                    f = f & ss
                Else
                    pOperator(ss, answer, e, d, place, in1, c, leftpar, rightpar)
                    If m_StopCalc Then GoTo Err_Renamed
                    If answer Then e = e & ss & " "
                End If
            End If

            place = place + 1
        Loop
        ' Excess ')' is caught during the scan, so only excess '(' is left to check here, using
        ' stop code 2.
        If leftpar > rightpar Then
            Dim s As String
            s = sMsg32
            ShowCalcError(s) : s = "" : m_StopCalc = 2 : GoTo Err_Renamed
        End If

        ' With no tokens, the collected number string is returned as it stands, such as "5 " for
        ' "5".
        If Len(e) = 0 Then GoTo Zero
        ' Drops a trailing "= " token left by a second '=' at the end of the text.
        If Mid(e, Len(e) - 1, 1) = "=" Then _
        e = Mid(e, 1, Len(e) - 2)
        clearparentheses(e)
        ' Each pass reduces the innermost range and clears the emptied pair. For "(1+2)*3", the
        ' first pass turns d into "3 3 " and e into "* ", and the second pass gives "9".
        Do While e <> ""
            findbounds(sw1, sw2, e)
            Dim i As Integer
            For i = 1 To 5

                makealgebra(sw1, sw2, dictionary(i), _
                              nomoreoperands, e, d)
                If m_StopCalc Then GoTo Err_Renamed
                ' Stops trying later operators once the range has shrunk; the next pass recomputes
                ' the bounds.
                If nomoreoperands Then Exit For
            Next i
            clearparentheses(e)
            sw1 = 1 : sw2 = Len(e)
        Loop

Zero:
        sResult = d
        ' An empty number string yields "0".
        If Len(sResult) = 0 Then sResult = "0"
        c = ""
Err_Renamed:
        If m_StopCalc = 1 Then
            place = symbplace(place)
        Else
            If m_StopCalc = 2 Or m_StopCalc = 3 Then
                place = symbplace(1)
            End If
        End If
        ReDim symbplace(1)
        ' Success depends on whether any calculator message was recorded, not on the stop code.
        sError = m_msgOut
        If sError = "" Then TextCalculator = True : Exit Function
        TextCalculator = False : Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function TextCalculator", "modCalc.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Converts text to Double and accepts ',' as the decimal separator, since Val recognises only
    ''' '.'; "2,5" gives 2.5.
    ''' </summary>
    Public Function ValReplaceComma(ByVal sExpression As String) As Double
        On Error GoTo Err_Renamed
        ValReplaceComma = Val(ReplaceComma(sExpression))
        Exit Function
Err_Renamed:
        ShowErrorMessage(Err.Description, "Function ValReplaceComma", "modCalc.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Replaces every comma with a dot; text without commas is returned unchanged.
    ''' </summary>
    Public Function ReplaceComma(ByVal sExpression As String) As String
        On Error GoTo Err_Renamed
        ReplaceComma = Replace(sExpression, ",", ".")
        Exit Function
Err_Renamed:
        ShowErrorMessage(Err.Description, "Function ReplaceComma", "modCalc.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Formats a Double rounded to five decimals, with no trailing zeros: 2.5 gives "2.50000" and
    ''' then "2.5", 3 gives "3." and then "3", and 1.234567 gives "1.23457".
    ''' </summary>
    Public Function FormatNumberToString(ByVal a As Double) As String
        Dim i, j As Integer
        FormatNumberToString = Trim(Format(a, "0.00000"))
        ' Format follows the current culture, so its decimal mark may be ','; the following steps
        ' search for '.'.
        Replacement(FormatNumberToString, ",", ".")

        If FormatNumberToString = "0.00000" Then
            FormatNumberToString = "0"
        Else
            If InStr(FormatNumberToString, ".") = 1 Then FormatNumberToString = "0" + FormatNumberToString

            If InStr(FormatNumberToString, ".") Then
                j = Len(FormatNumberToString)
                ' Scans from the right for the last character that is not '0', so j marks where
                ' the trimmed text ends.
                For i = Len(FormatNumberToString) To 1 Step -1
                    If Mid(FormatNumberToString, i, 1) <> "0" Then
                        j = i
                        Exit For
                    End If
                Next i

                If j > 0 Then FormatNumberToString = Mid(FormatNumberToString, 1, j)
                ' A whole number is left with a bare '.' after trimming, and that is removed too.
                If Right(FormatNumberToString, 1) = "." Then
                    j = Len(FormatNumberToString) - 1
                    If j > 0 Then FormatNumberToString = Mid(FormatNumberToString, 1, j)
                End If
            End If
        End If
    End Function

End Module

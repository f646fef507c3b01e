Namespace Utilities
''' <summary>
''' Evaluates infix arithmetic with %name% placeholders in three steps: tokenize, convert to postfix
''' with an operator stack, then evaluate with a value stack. Only + - * / are evaluated.
''' </summary>
Public Class EquationEvaluator
    Public Function TokenizeExpression(argExpression As String) As List(Of String)
        ' input Expression: (3+4)*%time%/((2-1)*5)+pow(2,2)
        ' Output : "(","3","+","4",")","*","%time%","/","(","(",'2","-","1",")","*","5",")","+","pow","(","2",",","2",")"
        Dim lstToken = New List(Of String)()
        ' True at the start and after any operator, '(' or comma, so a '-' there becomes
        ' the sign of the next number. "3*-2" gives "3","*","-2", while "3-2" gives "3","-","2".
        Dim allowSignedNumber As Boolean = True
        Dim temp = String.Empty
        For i As Integer = 0 To argExpression.Length - 1
            Dim c = argExpression(i)
            ' The following OR condition checks 2 things
            ' 1. If the current character is an operator or parenthesis
            ' 2. Part in OR operator's 2st statement actually 
            '   2.1 checks if allowSignedNumber and current char is '-'
            '   2.2 checks if lastToken is a signed number
            If TokenHelper.IsAnyOperator(c, allowSignedNumber) Then
                If temp.Length > 0 Then
                    lstToken.Add(temp)
                    temp = String.Empty
                End If
                lstToken.Add(c.ToString())
                allowSignedNumber = (c <> ")"c)
                ' When a char is not an operator or reach here it is allowed either
                '   a. Letter (for the Function)
                '   b. digit (for the number)
                '   c. '.' (as a part of number)
            ElseIf Char.IsLetterOrDigit(c) OrElse c = "."c OrElse c = "%"c OrElse (c = "-"c AndAlso allowSignedNumber) Then
                ' '%' is kept inside the token so %time% reaches the evaluator whole.
                temp += c
                allowSignedNumber = False
            End If
        Next
        If temp.Length > 0 Then
            lstToken.Add(temp)
        End If
        Return lstToken
    End Function

    Public Function ConvertToPostFix(argExpression As String) As Queue(Of String)
        ' Example
        ' input Expression: 3 + 4 * 2 / ( 1 - 5 ) ^ 2
        ' When tracking the code the token stack (known also as operator stack) and postFixExpression queue
        ' and the input queue of token will look like
        '
        ' Input token (it is queue takes from beginning)
        '
        ' 3+4*2/(1-5)^2
        '
        ' Token Stack (will be pop out from last)
        ' Stack out here ===>
        '
        ' postFix Expression (Results)

        Dim postFixExpression As New Queue(Of String)()
        Dim tokenStack As New Stack(Of String)()
        ' 1. Split the Expression and iterate the token we get the following list
        ' [3][+][4][*][2][/][(][1][-][5][)][^][2]
        For Each token As String In TokenizeExpression(argExpression)
            ' if number push it to the postFixExpression queue
            If TokenHelper.IsNumber(token) Then
                postFixExpression.Enqueue(token)

                ' if a variable push it to the postFixExpression queue
            ElseIf TokenHelper.IsEvvaLinVariable(token) Then
                postFixExpression.Enqueue(token)

                ' if a function push it to tokenStack
            ElseIf TokenHelper.IsFunction(token) Then
                tokenStack.Push(token)

                ' if token is ',' (argument separator) pop out all operator stack to postfixExpression 
                ' queue while the Item of the token is '(' stop and select the next token
            ElseIf token = "," Then
                While tokenStack.Count > 0 AndAlso tokenStack.Peek() <> "("
                    postFixExpression.Enqueue(tokenStack.Pop())
                End While
            ElseIf TokenHelper.IsOperator(token) Then
                ' in this condition the token is an operator 
                ' while there is an operator in on the top of the token stack
                While tokenStack.Count > 0 AndAlso TokenHelper.IsOperator(tokenStack.Peek())
                    ' Pops while the stack top binds at least as tightly (left-associative) or
                    ' strictly tighter (right-associative). For "8-3-2", the first '-' is popped
                    ' when the second arrives, giving 8 3 - 2 - = 3.
                    If (TokenHelper.IsLeftAssociative(token) AndAlso tokenStack.Count > 0 AndAlso TokenHelper.GetPrecedenceFor(token) <= TokenHelper.GetPrecedenceFor(tokenStack.Peek())) OrElse (TokenHelper.IsRightAssociative(token) AndAlso TokenHelper.GetPrecedenceFor(token) < TokenHelper.GetPrecedenceFor(tokenStack.Peek())) Then
                        postFixExpression.Enqueue(tokenStack.Pop())
                    Else
                        Exit While
                    End If
                End While
                tokenStack.Push(token)

                ' condition is it is a left parenthesis push it to tokenStack
            End If
            ' "(" and ")" match none of the branches above, so they are handled here.
            If token.Equals("(") Then
                tokenStack.Push(token)
            End If
            ' Pops back to the matching "(" and discards it; parentheses never reach the output.
            ' With no "(" on the stack, the final Pop runs on an empty stack and throws
            ' InvalidOperationException.
            If token.Equals(")") Then
                While tokenStack.Count > 0 AndAlso tokenStack.Peek() <> "("
                    postFixExpression.Enqueue(tokenStack.Pop())
                End While
                tokenStack.Pop()
            End If

            ' if it is a function pop it from the token to postFix queue 
            If tokenStack.Count > 0 AndAlso TokenHelper.IsFunction(tokenStack.Peek()) Then
                postFixExpression.Enqueue(tokenStack.Pop())
            End If
        Next

        ' Stops at the first non-operator, such as an unmatched "(", so that entry and everything
        ' below it never reach the output.
        While tokenStack.Count > 0 AndAlso TokenHelper.IsOperator(tokenStack.Peek())
            postFixExpression.Enqueue(tokenStack.Pop())
        End While
        Return postFixExpression
    End Function

    ''' <summary>
    ''' Consumes argQueue. For example, the queue 3 4 2 * + evaluates to 11.
    ''' </summary>
    Public Function EvaluatePostFix(argQueue As Queue(Of String), Optional argHashTable As Hashtable = Nothing) As Double
        Dim result As Double
        Dim valueBuffer As Double
        Dim token As String
        Dim valueStack As New Stack(Of Double)()
        While argQueue.Count > 0
            ' . Pop an entry from the expression
            ' . If it is a number, Push it to the stack
            ' . If it is an operator, 
            '     *pop 2 entries from the stack
            '     *apply it to those 2 numbers
            '     *push the result to the stack
            ' . when the expression is ended, the number on the stack is the result
            token = argQueue.Dequeue()


            If TokenHelper.IsNumber(token) Then
                valueStack.Push(Convert.ToDouble(token, Globalization.CultureInfo.InvariantCulture))

            ElseIf TokenHelper.IsEvvaLinVariable(token) Then
                If argHashTable Is Nothing Then
                    Throw New InvalidExpressionException("Found expression with EvvaLin variable but no hashtable")
                End If

                ' Lookup uses the whole token, percent signs included, for example key "%time%".
                If Not argHashTable.ContainsKey(token) Then
                    Throw New InvalidExpressionException("Unable to find EvvaLin variable:" & token)
                End If

                ' The value goes through ToString and is parsed with the current culture, so a
                ' stored number or a numeric string both work.
                If Not Double.TryParse(argHashTable(token).ToString, valueBuffer) Then
                    Throw New InvalidExpressionException("EvvaLin variable " & token & " does not resolve to a number: " & argHashTable(token).ToString)
                Else
                    valueStack.Push(valueBuffer)
                End If

            Else

                Select Case token
                    ' Else Operator =>
                    Case "+"
                        ' This stack Should have at least 2 values
                        ' to Compute the arithmetic
                        If valueStack.Count < 2 Then
                            Throw New InvalidExpressionException("Found addition operator but not enough operands")
                        End If
                        result = valueStack.Pop() + valueStack.Pop()
                        valueStack.Push(result)
                        Exit Select

                    Case "-"
                        If valueStack.Count < 2 Then
                            Throw New InvalidExpressionException("Found subtraction operator but not enough operands")
                        End If

                        ' The right operand is popped first: "8 2 -" gives 6, not -4. Division
                        ' follows the same order.
                        valueBuffer = valueStack.Pop()
                        result = valueStack.Pop() - valueBuffer
                        valueStack.Push(result)
                        Exit Select

                    Case "*"
                        If valueStack.Count < 2 Then
                            Throw New InvalidExpressionException("Found multipication operator but not enough operands")
                        End If
                        result = valueStack.Pop() * valueStack.Pop()
                        valueStack.Push(result)
                        Exit Select

                    Case "/"
                        If valueStack.Count < 2 Then
                            Throw New InvalidExpressionException("Found division operator but not enough operands")
                        End If

                        valueBuffer = valueStack.Pop()
                        ' Double division: dividing by zero yields Infinity or NaN rather than
                        ' throwing.
                        result = valueStack.Pop() / valueBuffer
                        valueStack.Push(result)
                        Exit Select

                    ' Operators the converter accepts but this does not evaluate (=, ! and ^) end
                    ' here, so "2^3" throws.
                    Case Else
                        Throw New InvalidExpressionException("Found invalid operator:" & token)
                End Select
            End If
        End While
        ' Empty input (no values) and leftover operands such as "1 2" both fail this check.
        If valueStack.Count <> 1 Then
            Throw New InvalidExpressionException("Expression did not evaluate to a single number")
        End If
        Return valueStack.Pop()
    End Function

    Public Function Evaluate(argExpression As String, Optional argHashTable As Hashtable = Nothing) As Double
        'Until Now we have the string token by token and 
        'if you don't understand what I trying to do read the basic of PostFixExpression 
        'PostFixExpression is required to evaluate the token (applying arithmetic) in order 
        'until we get only one Item in the stack (and it will be the result)
        Dim pfe = ConvertToPostFix(argExpression)
        Return EvaluatePostFix(pfe, argHashTable)
    End Function

    Private Class TokenHelper
        Private Const _operators As String = "+-*/=!^"
        Private Const _allOperators As String = "+-*/=!^(),"
        Private Const _leftAssociativeOperators As String = "*/+-"
        Private Const _rightAssociatedOperators As String = "!=^"

        ''' <summary>
        ''' Each key groups operators of equal precedence. GetPrecedenceFor searches by substring,
        ''' so "+" and "-" both give 2.
        ''' </summary>
        Private Shared ReadOnly _operatorsToPrecedenceMapping As Dictionary(Of String, Integer)

        Shared Sub New()
            _operatorsToPrecedenceMapping = New Dictionary(Of String, Integer)()
            _operatorsToPrecedenceMapping.Add("=", 1)
            _operatorsToPrecedenceMapping.Add("+-", 2)
            _operatorsToPrecedenceMapping.Add("*/", 3)
            _operatorsToPrecedenceMapping.Add("!", 4)
            _operatorsToPrecedenceMapping.Add("^", 5)
        End Sub


        Public Shared Function IsOperator(argToken As String) As Boolean
            'return true if the token is an operator
            If String.IsNullOrEmpty(argToken) Then
                Return False
            End If
            Return _operators.Contains(argToken)

        End Function

        Public Shared Function IsAnyOperator(argToken As Char, argTreatMinusAsNegator As Boolean) As Boolean
            'return true if the argToken is any Operator, parenthesis or argument separator.
            If argToken = "-"c AndAlso argTreatMinusAsNegator Then
                Return False
            End If
            Return _allOperators.Contains(argToken)
        End Function


        Public Shared Function GetPrecedenceFor(argToken As String) As Integer
            For Each pair As KeyValuePair(Of String, Integer) In _operatorsToPrecedenceMapping
                If pair.Key.Contains(argToken) Then
                    Return pair.Value
                End If
            Next
            Throw New InvalidOperationException(String.Format("{0} is not a valid operator", argToken))
        End Function


        Public Shared Function IsNumber(argToken As String) As Boolean
            Dim buffer As Double
            ' Uses the invariant culture and accepts a leading sign and exponents, for example "-2"
            ' and "1e3".
            If Double.TryParse(argToken, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, buffer) Then
                Return True
            End If
            Return False
        End Function

        Public Shared Function IsEvvaLinVariable(argToken As String) As Boolean
            'Returns true if the argToken is a EvvaLin style variable like %test%

            If argToken.Length > 0 AndAlso argToken.StartsWith("%") AndAlso argToken.EndsWith("%") Then
                Return True
            End If
            Return False
        End Function

        Public Shared Function IsFunction(argToken As String) As Boolean
            Dim buffer As Char
            ' Char.TryParse succeeds only for a one-character string, so multi-letter names never
            ' count as functions.
            If Char.TryParse(argToken, buffer) Then
                If buffer >= "A"c AndAlso buffer <= "Z"c Then
                    Return True
                End If
            End If
            Return False
        End Function

        Public Shared Function IsLeftAssociative(argToken As String) As Boolean
            ' ConvertToPostFix calls this only with operator tokens, which the tokenizer emits as
            ' single characters.
            If String.IsNullOrEmpty(argToken) OrElse (argToken.Length <> 1) Then
                Throw New ArgumentException("Incorrect Token! Tokens should only be 1 character only")
            End If
            Return _leftAssociativeOperators.Contains(argToken)
        End Function

        Public Shared Function IsRightAssociative(argToken As String) As Boolean
            If String.IsNullOrEmpty(argToken) OrElse (argToken.Length <> 1) Then
                Throw New ArgumentException("Incorrect Token! Tokens should only be 1 character only")
            End If
            Return _rightAssociatedOperators.Contains(argToken)
        End Function
    End Class
End Class
End Namespace

' Evaluates arithmetic expressions in three stages. TokenizeExpression splits the text into
' operands and operator characters, ConvertToPostFix reorders them into postfix with an operator
' stack, and EvaluatePostFix runs the postfix queue against a stack of Doubles. TokenHelper
' classifies tokens for the last two stages and holds the precedence table. Operands are numbers
' or single uppercase letters looked up in a caller-supplied Hashtable. For example,
' Evaluate("A*2+1") with A mapped to 3 becomes A 2 * 1 + and returns 7.
Namespace QUALAVEX
Public Class EquationEvaluator

    Private Class TokenHelper

        ''' <summary>
        ''' The binary-operator characters; "=", "!" and "^" also appear in BoolTokens, which
        ''' ConvertToPostFix tests first.
        ''' </summary>
        Private Const NumericTokens = "+-*/=!^"
        ''' <summary>
        ''' TokenizeExpression ends the current operand on any of these, including the comma and
        ''' both parentheses.
        ''' </summary>
        Private Const AllTokens = "+-*/=!^(),"
        Private Const MultTokens = "*/+-"
        Private Const BoolTokens = "!=^"

        ''' <summary>
        ''' A smaller number binds tighter. An incoming operator pops the one on the stack only when
        ''' its number is greater than or equal to it. "=" and "!" have no entry.
        ''' </summary>
        Private Shared ReadOnly Precendence As New Dictionary(Of String, Integer) From {
            {"*", 1},
            {"/", 1},
            {"+", 3},
            {"-", 3},
            {"^", 5}
        }

        Public Shared Function NumericToken(argToken As String) As Boolean
            Dim result As Boolean
            If String.IsNullOrEmpty(argToken) Then GoTo LeaveFunction
            result = NumericTokens.Contains(argToken)
LeaveFunction:
            Return result
        End Function

        ''' <summary>
        ''' Returns True when the character stands alone as a token; in "2*-3" the "-" after "*"
        ''' returns False and becomes part of "-3".
        ''' </summary>
        Public Shared Function Token(argChar As Char, previoustokenwasatoken As Boolean) As Boolean
            Dim result As Boolean
            If argChar = "-"c Then
                ' if the previous token was blank, an operator, numeric token or nothing, it's a negative sign, so not a token
                If previoustokenwasatoken Then
                    result = False
                    GoTo LeaveFunction
                End If
            End If

            result = AllTokens.Contains(argChar)

LeaveFunction:
            Return result
        End Function

        ''' <summary>
        ''' Scans the table for a key containing the operator and returns its number, so "+" gives
        ''' 3. "=" and "!" find no key and raise InvalidOperationException.
        ''' </summary>
        Public Shared Function Precedence(argToken As String) As Integer
            Dim result As Integer
            For Each g In Precendence
                If g.Key.Contains(argToken) Then
                    result = g.Value
                    GoTo LeaveFunction
                End If
            Next
            Throw New InvalidOperationException(String.Format("Unknown operator '{0}'.", argToken))
LeaveFunction:
            Return result
        End Function

        ''' <summary>
        ''' Uses the invariant culture with Float plus AllowThousands, so "-2", "1.5e3" and "1,000"
        ''' count as numbers but "5%" does not.
        ''' </summary>
        Public Shared Function IsNumeric(argToken As String) As Boolean
            Dim number As Double
            Dim result As Boolean
            If Double.TryParse(argToken, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, number) Then
                ' it's a number
                result = True
            Else
                ' it's not numeric
                result = False
            End If

            Return result
        End Function

        ''' <summary>
        ''' True for a token that starts and ends with a double quote; a lone quote character
        ''' qualifies because it does both.
        ''' </summary>
        Public Shared Function IsString(argToken As String) As Boolean
            Dim length As Integer = argToken.Length
            Dim minLength = 0
            Dim bIsString As Boolean

            If length > minLength Then
                If argToken.StartsWith(""""c) Then
                    If argToken.EndsWith(""""c) Then
                        bIsString = True
                        GoTo LeaveFunction
                    End If
                End If
            End If

            bIsString = False

LeaveFunction:
            Return bIsString
        End Function

        ''' <summary>
        ''' Char.TryParse succeeds only for a one-character string, so variables are the single
        ''' letters A to Z; "a" and "AB" are not variables.
        ''' </summary>
        Public Shared Function IsVariable(argToken As String) As Boolean
            Dim letter As Char
            Dim bIsVariable As Boolean

            If Char.TryParse(argToken, letter) Then
                If letter >= "A"c Then
                    If letter <= "Z"c Then
                        bIsVariable = True
                        GoTo LeaveFunction
                    End If
                End If
            End If

            bIsVariable = False

LeaveFunction:

            Return bIsVariable
        End Function

        ''' <summary>
        ''' Throws ArgumentException for null, empty or longer strings; for one character it returns
        ''' True only for "!", "=" or "^". In ConvertToPostFix, any operand that is neither numeric
        ''' nor a single uppercase letter, such as "AB", therefore ends in this exception.
        ''' </summary>
        Public Shared Function IsFunction(argToken As String) As Boolean
            If String.IsNullOrEmpty(argToken) Then
                GoTo ThrowException
            End If
            ' One character jumps past the throw to the lookup; any other length falls through
            ' into it.
            If argToken.Length = 1 Then
                GoTo LeaveFunction
            End If

ThrowException:
            Throw New ArgumentException("must be a single character string")

LeaveFunction:
            Return BoolTokens.Contains(argToken)
        End Function

        ''' <summary>
        ''' Follows the same length rule as IsFunction, and returns True for all four arithmetic
        ''' operators, not only * and /.
        ''' </summary>
        Public Shared Function Multiplication(argToken As String) As Boolean
            If String.IsNullOrEmpty(argToken) Then
                GoTo ThrowException
            End If
            If argToken.Length = 1 Then
                GoTo LeaveFunction
            End If

ThrowException:
            Throw New ArgumentException("must be a single character string")

LeaveFunction:
            Return MultTokens.Contains(argToken)
        End Function

    End Class

    ''' <summary>
    ''' Walks the text once, building operands in strBuilder and flushing them when an operator
    ''' character arrives. bLastWasToken starts True, so a leading "-" is a sign. Characters that
    ''' match neither case, such as spaces and quotes, are skipped without ending the operand, so
    ''' "12 34" yields "1234". For example, "3-(-2)" gives 3, -, (, -2, ).
    ''' </summary>
    Public Function TokenizeExpression(argExpression As String) As List(Of String)
        Dim lstTokens As New List(Of String)
        Dim bLastWasToken As Boolean = True
        Dim strBuilder As String = String.Empty

        For i = 0 To argExpression.Length - 1
            Select Case True
                Case TokenHelper.Token(argExpression(i), bLastWasToken)
                    ' if it's an operator, add any stragglers and then add the token
                    If strBuilder.Length > 0 Then
                        lstTokens.Add(strBuilder)
                        strBuilder = String.Empty
                    End If
                    lstTokens.Add(argExpression(i).ToString())
                    ' After ")" a "-" is subtraction; after any other operator or "(" it starts a
                    ' negative number.
                    bLastWasToken = argExpression(i) <> ")"c
                ' The "-" clause is reached only when Token returned False for it, which happens
                ' right after an operator or at the start.
                Case Char.IsLetterOrDigit(argExpression(i)), argExpression(i) = "."c, argExpression(i) = "%"c, argExpression(i) = "-"c AndAlso bLastWasToken = True
                    strBuilder = strBuilder & argExpression(i)
                    bLastWasToken = False
            End Select
        Next
        If strBuilder.Length > 0 Then lstTokens.Add(strBuilder)

        Return lstTokens
    End Function

    ''' <summary>
    ''' Operands go straight to the queue, while an arithmetic operator first pops stacked operators
    ''' whose number is less than or equal to its own. Equal levels therefore run left to right:
    ''' "8-3-2" becomes 8 3 - 2 -, and "2*3+4" becomes 2 3 * 4 +. Commas and any token no case
    ''' claims, such as "a", are dropped.
    ''' </summary>
    Public Function ConvertToPostFix(argExpression As String) As Queue(Of String)
        Dim theQueue = New Queue(Of String)
        Dim theStack = New Stack(Of String)
        Dim lstExpression = TokenizeExpression(argExpression)

        For Each g In lstExpression
            Select Case True
                Case TokenHelper.IsNumeric(g)
                    theQueue.Enqueue(g)
                Case TokenHelper.IsVariable(g)
                    theQueue.Enqueue(g)
                ' Only "!", "=" and "^" get here; the check at the end of the loop moves them to
                ' the queue in the same pass.
                Case TokenHelper.IsFunction(g)
                    theStack.Push(g)
                ' Pops back to the matching "("; the block below runs the same loop, finds "(" on
                ' top and removes it.
                Case g = ")"
                    While theStack.Count > 0 AndAlso theStack.Peek <> "("
                        theQueue.Enqueue(theStack.Pop)
                    End While
                Case TokenHelper.NumericToken(g)
                    While theStack.Count > 0 AndAlso TokenHelper.NumericToken(theStack.Peek())
                        ' Pops while the incoming operator's number is at least the stacked one's.
                        ' "+" (3) pops "*" (1), while "*" (1) leaves "+" (3) in place. The loop
                        ' also stops at "(", since "(" is not a NumericToken.
                        If TokenHelper.Multiplication(g) AndAlso theStack.Count > 0 AndAlso TokenHelper.Precedence(g) >= TokenHelper.Precedence(theStack.Peek()) OrElse TokenHelper.IsFunction(g) AndAlso TokenHelper.Precedence(g) >= TokenHelper.Precedence(theStack.Peek()) Then
                            theQueue.Enqueue(theStack.Pop)
                        Else : Exit While : End If
                    End While
                    theStack.Push(g)
            End Select

            ' A "(" falls through every case above and is pushed only here.
            If g.Equals("(") Then
                theStack.Push(g)
            End If
            If g.Equals(")") Then
                While theStack.Count > 0 AndAlso theStack.Peek <> "("
                    theQueue.Enqueue(theStack.Pop)
                End While
                ' Removes the "(" itself; with no "(" on the stack, Stack.Pop raises
                ' InvalidOperationException for the unmatched ")".
                theStack.Pop()
            End If
            If theStack.Count > 0 Then
                If TokenHelper.IsFunction(theStack.Peek()) Then
                    theQueue.Enqueue(theStack.Pop())
                End If
            End If
        Next
        ' Draining stops at the first "(" left open, so operators beneath it are not queued.
        While theStack.Count > 0 AndAlso TokenHelper.NumericToken(theStack.Peek())
            theQueue.Enqueue(theStack.Pop)
        End While

        Return theQueue
    End Function

    ''' <summary>
    ''' Consumes the queue, leaving it empty. Operands are pushed, and each operator pops two values
    ''' and pushes the result. Only +, -, * and / are computed; any other token, including ^, = and
    ''' !, raises InvalidExpressionException.
    ''' </summary>
    Public Function EvaluatePostFix(argQueue As Queue(Of String), Optional argHashTable As Hashtable = Nothing) As Double
        Dim val As String
        Dim theStack = New Stack(Of Double)
        Dim numA As Double
        Dim numB As Double
        Dim numResult As Double

        While argQueue.Count > 0
            val = argQueue.Dequeue
            Select Case True
                Case TokenHelper.IsNumeric(val)
                    theStack.Push(Convert.ToDouble(val, Globalization.CultureInfo.InvariantCulture))
                ' The hashtable key is the token itself (quotes included for a quoted name), and
                ' its value's ToString must parse as a Double.
                Case TokenHelper.IsString(val), TokenHelper.IsVariable(val)
                    If argHashTable Is Nothing Then Throw New InvalidExpressionException("No hashtable provided for values.")
                    If Not argHashTable.ContainsKey(val) Then Throw New InvalidExpressionException("Hashtable does not contain a mapping for " & val)

                    ' Unlike literals, the mapped value is parsed with the current culture.
                    If Not Double.TryParse(argHashTable.Item(val).ToString, numA) Then Throw New InvalidExpressionException("Hashtable value for " & val & " is not numeric: " & argHashTable.Item(val).ToString)

                    theStack.Push(numA)
                Case Else
                    Select Case val
                        Case "+"
                            If theStack.Count < 2 Then Throw New InvalidExpressionException("Two numbers required.")
                            numResult = theStack.Pop + theStack.Pop
                            theStack.Push(numResult)
                        Case "-"
                            If theStack.Count < 2 Then Throw New InvalidExpressionException("Two numbers required.")
                            ' The first pop is the right operand: for 8 3 -, numB is 3 and the
                            ' result is 5.
                            numB = theStack.Pop
                            numResult = theStack.Pop - numB
                            theStack.Push(numResult)
                        Case "*"
                            If theStack.Count < 2 Then Throw New InvalidExpressionException("Two numbers required.")
                            numResult = theStack.Pop * theStack.Pop
                            theStack.Push(numResult)
                        Case "/"
                            If theStack.Count < 2 Then Throw New InvalidExpressionException("Two numbers required.")
                            numB = theStack.Pop
                            ' This is Double division, so dividing by zero gives Infinity or NaN
                            ' instead of an exception.
                            numResult = theStack.Pop / numB
                            theStack.Push(numResult)
                        Case Else
                            Throw New InvalidExpressionException("An unknown error occurred while parsing the expression: expression item=" & val)
                    End Select
            End Select
        End While

        ' Exactly one value must remain. An empty expression leaves none, and "2,3" leaves two
        ' because the comma is dropped; both throw.
        If theStack.Count <> 1 Then Throw New InvalidExpressionException("something's wrong with your expression")
        Return theStack.Pop
    End Function

    ''' <summary>
    ''' The hashtable is needed only when the expression has variables.
    ''' </summary>
    Public Function Evaluate(argExpression As String, Optional argHashTable As Hashtable = Nothing) As Double
        Dim queuePostfix = ConvertToPostFix(argExpression)
        Return EvaluatePostFix(queuePostfix, argHashTable)
    End Function

End Class
End Namespace

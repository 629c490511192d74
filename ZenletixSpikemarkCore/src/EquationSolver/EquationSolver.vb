Imports System.Globalization

Namespace EquationSolver
    ''' <summary>
    ''' Works out the value of a typed arithmetic expression, such as "120+24" or "(10-2.5)*2", for
    ''' the text boxes that take a number.
    ''' </summary>
    Public Class EquationSolver

        ''' <summary>
        ''' Numbers in the current culture, joined by + - * / with the usual precedence, parentheses
        ''' and a leading sign. Spaces are ignored.
        ''' </summary>
        ''' <returns>The value, or Double.NaN when the text is no such expression.</returns>
        Public Shared Function Solve(equation As String) As Double
            If equation Is Nothing Then Return Double.NaN
            ' Spaces are removed first, so the parse functions only ever look at significant
            ' characters, and position marks the next character to read.
            Dim text As String = equation.Replace(" ", "")
            Dim position As Integer = 0
            Dim result As Double = ParseSum(text, position)
            ' If text is left over, the expression ended early. For example, "1+2)" stops at ")"
            ' with position 3 of 4, so the result is NaN.
            If position <> text.Length Then Return Double.NaN
            Return result
        End Function

        ''' <summary>
        ''' ParseSum calls ParseProduct, which calls ParseFactor, so * and / bind tighter than + and
        ''' -. Operators fold left to right, so "10-2-3" gives (10-2)-3 = 5.
        ''' </summary>
        Private Shared Function ParseSum(text As String, ByRef position As Integer) As Double
            Dim result As Double = ParseProduct(text, position)
            While position < text.Length AndAlso (text(position) = "+"c OrElse text(position) = "-"c)
                Dim op As Char = text(position)
                position += 1
                Dim right As Double = ParseProduct(text, position)
                result = If(op = "+"c, result + right, result - right)
            End While
            Return result
        End Function

        Private Shared Function ParseProduct(text As String, ByRef position As Integer) As Double
            Dim result As Double = ParseFactor(text, position)
            While position < text.Length AndAlso (text(position) = "*"c OrElse text(position) = "/"c)
                Dim op As Char = text(position)
                position += 1
                Dim right As Double = ParseFactor(text, position)
                ' Dividing by zero gives an infinity, not NaN, so "1/0" still counts as a valid
                ' expression.
                result = If(op = "*"c, result * right, result / right)
            End While
            Return result
        End Function

        Private Shared Function ParseFactor(text As String, ByRef position As Integer) As Double
            ' An operator at the end, as in "5+", lands here, and the NaN carries through the
            ' arithmetic above.
            If position >= text.Length Then Return Double.NaN
            If text(position) = "-"c OrElse text(position) = "+"c Then
                ' Signs recurse, so "--3" gives 3 and "-(2+1)" gives -3.
                Dim sign As Double = If(text(position) = "-"c, -1, 1)
                position += 1
                Return sign * ParseFactor(text, position)
            End If
            If text(position) = "("c Then
                position += 1
                Dim inner As Double = ParseSum(text, position)
                ' If the closing parenthesis is missing, as in "(1+2", the result is NaN.
                If position >= text.Length OrElse text(position) <> ")"c Then Return Double.NaN
                position += 1
                Return inner
            End If

            Dim separator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Dim start As Integer = position
            ' The scan accepts any mix of digits and separators, such as "1.2.3", and leaves
            ' TryParse to reject it.
            While position < text.Length AndAlso (Char.IsDigit(text(position)) OrElse separator.Contains(text(position)))
                position += 1
            End While
            Dim value As Double
            ' AllowDecimalPoint excludes signs, which ParseFactor handles. An empty token, as in
            ' "()" or "*3", fails to parse, so the result is NaN.
            If Not Double.TryParse(text.Substring(start, position - start), NumberStyles.AllowDecimalPoint, CultureInfo.CurrentCulture, value) Then Return Double.NaN
            Return value
        End Function

    End Class
End Namespace

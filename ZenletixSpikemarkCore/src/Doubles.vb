Public Class Doubles
    ''' <summary>
    ''' This is globally how "Equal" things will mean for doubles
    ''' </summary>
    Public Shared Function AreEqual(left As Double, right As Double, Optional threshold As Double = 0.001) As Boolean
        ' Uses a strict comparison: a difference of exactly threshold is not equal. 1.0 and 1.0005
        ' are equal; 1.0 and 1.002 are not.
        Return (Math.Abs(left - right) < threshold)
    End Function
    Public Shared Function AreNotEqual(left As Double, right As Double, Optional threshold As Double = 0.001) As Boolean
        Return Not AreEqual(left, right, threshold)
    End Function
    ''' <summary>
    ''' This is the absolute value greater than comparison so negatives would give true no matter the size
    ''' </summary>
    Public Shared Function IsGreaterThanOrEqualTo(left As Double, right As Double, Optional threshold As Double = 0.01) As Boolean

        ' Returns False whenever left is below right, even inside threshold. Otherwise it is True
        ' when the magnitudes differ by more than threshold, by about threshold, or are equal within threshold. For
        ' example, 5.02 against 5.0 gives True.
        If left < right Then
            Return False
        Else
            left = Math.Abs(left)
            right = Math.Abs(right)
            Dim dif As Double = Math.Abs(left - right)
            If dif > threshold Then Return True
            Return AreEqual(left, right, threshold) OrElse AreEqual(dif, threshold)
        End If

    End Function
    Public Shared Function IsGreaterThan(left As Double, right As Double, Optional threshold As Double = 0.01) As Boolean
        If left < right Then
            Return False
        Else
            left = Math.Abs(left)
            right = Math.Abs(right)

            Return (Math.Abs(left - right) > threshold)
        End If
    End Function
    ''' <summary>
    ''' This is the absolute value less than comparison so negatives would give false no matter the size
    ''' </summary>
    Public Shared Function IsLessThanOrEqualTo(left As Double, right As Double, Optional threshold As Double = 0.01) As Boolean
        ' Mirrors the greater-than check with the order test reversed.
        If left > right Then
            Return False
        Else
            left = Math.Abs(left)
            right = Math.Abs(right)
            Dim dif As Double = Math.Abs(left - right)
            If dif > threshold Then Return True
            Return AreEqual(left, right, threshold) OrElse AreEqual(dif, threshold)
        End If
    End Function


    Public Shared Function IsLessThan(left As Double, right As Double, Optional threshold As Double = 0.01) As Boolean
        ' Strict like IsGreaterThan: left must be below right by more than threshold, so equal
        ' values, or 1.005 against 1.0 with the 0.01 default, are not less.
        Return (left < right - threshold)
    End Function

    Public Shared Function IsZero(num As Double) As Boolean
        ' Uses AreEqual's 0.001 default, not 0.01.
        Return AreEqual(0, num)
    End Function
    Public Shared Function OneDecimalDouble(dbl As Double) As String
        ' Format uses the current culture. For example, 1234.56 becomes "1,234.6" where the comma
        ' is the group separator.
        Return Format(dbl, "###,###,###,##0.0")
    End Function

    Public Shared Function TwoDecimalDouble(dbl As Double) As String
        Return Format(dbl, "###,###,###,##0.00")
    End Function
    ''' <summary>
    ''' Used for Statistics Page
    ''' </summary>
    Public Shared Function Average(values As List(Of Double)) As Double
        ' An empty list gives 0, not NaN.
        If values.Count = 0 Then Return 0

        Dim sum As Double = 0
        For Each value As Double In values
            sum = sum + value
        Next
        Return sum / values.Count
    End Function
    ''' <summary>
    ''' Used for Statistics Page
    ''' </summary>
    Public Shared Function STD(mue As Double, values As List(Of Double)) As Double
        ' Population deviation, dividing by n. mue must be the mean of values. For example, {2,4}
        ' with mue 3 gives 1.
        Dim quardratic As New List(Of Double)
        For Each value As Double In values
            Dim sq As Double = (value - mue) ^ 2
            quardratic.Add(sq)
        Next
        Return Math.Sqrt(Average(quardratic))
    End Function

End Class

Imports System.Runtime.CompilerServices

''' <summary>
''' The Doubles comparisons as extension methods on Double. Being module members, they can also
''' be called unqualified.
''' </summary>
Public Module DoubleExtensions
    <Extension()>
    Public Function AreEqual(left As Double, right As Double, Optional threshold As Double = 0.001) As Boolean
        Return Doubles.AreEqual(left, right, threshold)
    End Function

    <Extension()>
    Public Function AreNotEqual(left As Double, right As Double, Optional threshold As Double = 0.001) As Boolean
        Return Doubles.AreNotEqual(left, right, threshold)
    End Function

    <Extension()>
    Public Function IsZero(num As Double) As Boolean
        Return Doubles.IsZero(num)
    End Function
End Module

' Builds a caption for a recording list from two bound values. The first value appears in "Run on
' {0}" text when the second is above zero; otherwise the caption is "No Data Recorded".
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class EmptyCollectionToNoRecordingsConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object,
                            ByVal targetType As Type,
                            ByVal parameter As Object,
                            ByVal culture As CultureInfo) _
        As Object Implements IMultiValueConverter.Convert

        ' values(0) is formatted with its own ToString, so the bound object decides the text after
        ' "Run on".
        Dim collection = values(0)
        Dim count = values(1)

        ' The count is compared late-bound. Only a count above 0 shows the run label: 0
        ' shows "No Data Recorded".
        If count > 0 Then

            ' For example, values(0) = "Stage A" with a count of 3 gives "Run on Stage A".
            Return String.Format("Run on {0}", collection)
        End If

        Return "No Data Recorded"
    End Function

    Public Function ConvertBack(ByVal value As Object,
                                ByVal targetTypes() As Type,
                                ByVal parameter As Object,
                                ByVal culture As CultureInfo) _
        As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace

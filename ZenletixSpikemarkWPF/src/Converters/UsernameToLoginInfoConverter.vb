Imports System.Globalization
Imports System.Windows.Data
Imports Zenletix.SpikemarkWPF.ViewModels

Namespace Converters

    ''' <summary>
    ''' Wraps a user name in the LoginVM.LoginInfo that CreateAccountVM.CreateAccountCommand and
    ''' LoginVM.AuthenticateUserCommand take as their parameter. The password stays out of it: the
    ''' view models read their own.
    ''' </summary>
    Public Class UsernameToLoginInfoConverter
        Implements IValueConverter

        Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return New LoginVM.LoginInfo With {.Username = TryCast(value, String)}
        End Function

        Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class

End Namespace

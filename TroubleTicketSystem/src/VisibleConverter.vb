' Converts between WPF Visibility and Boolean: Convert reports whether a Visibility is anything
' but Collapsed, and ConvertBack turns only an actual Boolean True into Visible.
Imports System.Windows.Data
Imports RBControl

''' <summary>
''' is Nothing, than hidden
''' </summary>
''' <remarks></remarks>
Public Class VisibleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim result As Boolean = False

        Try
            If Not value Is Nothing Then
                If TypeOf (value) Is System.Windows.Visibility Then
                    ' Hidden counts as visible here, giving True; only Collapsed gives False, and
                    ' Nothing or a value that is not a Visibility, such as a Boolean, leaves
                    ' result False.
                    result = If(CType(value, System.Windows.Visibility) = Windows.Visibility.Collapsed, False, True)
                End If
            End If
            Return result
        Catch ex As Exception
            LogManager.logError(ex, "Convert-VisibleConverter", True)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' False, Nothing or the string "True" all give Collapsed, because the TypeOf test admits only
    ''' a real Boolean.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

        Dim result As System.Windows.Visibility = Windows.Visibility.Collapsed

        Try
            '
            '   Rückgabe nur, wenn ausdrückklich true
            '
            If TypeOf (value) Is Boolean AndAlso CType(value, Boolean) = True Then
                result = System.Windows.Visibility.Visible
            End If
            Return result
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-VisibleConverter", True)
            Return Nothing
        End Try

    End Function
End Class

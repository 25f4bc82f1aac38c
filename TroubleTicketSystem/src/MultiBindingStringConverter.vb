' Joins the first two values of a WPF MultiBinding into one display string separated by a space,
' one way only.
Imports System.Windows.Data
Imports RBControl


''' <summary>
''' Converter um text und entry an der Ausgabe zusammen zu bringen
''' </summary>
''' <remarks></remarks>
Public Class MultiBindingStringConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            ' Values "A" and 17 give "A 17"; further values are ignored, and fewer than two values
            ' or a Nothing entry throws, is logged and yields Nothing.
            Return values(0).ToString & " " & values(1).ToString
        Catch ex As Exception
            LogManager.logError(ex, "Convert-MultiBindingStringConverter", True)
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Try
            Throw New NotSupportedException("Cannot convert back")
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-MultiBindingStringConverter", True)
            Return Nothing
        End Try
    End Function
End Class

Imports System.Windows
Imports System.Windows.Data
Imports RBControl

''' <summary>
''' Revision 10343
''' Das TimeFrameGrid kann von einem Endkunden Datum ("veranwortet durch") eingestellt werden
''' Ist dieser gesetzt, ist dieser maskgeblich und dementsprechend muss vom DateEditor bis 
''' zu Enddatum das TimeGrid eingeschränkt sein.
''' </summary>
Public Class LeftMarginConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' The bound value sets only the left edge. The other three sides stay fixed at 1, so
            ' 40 gives Thickness(40,1,1,1). A non-numeric value ends in the catch and returns
            ' Nothing.
            Return New Thickness(CDbl(value), 1, 1, 1)
        Catch ex As Exception
            LogManager.logError(ex, "Convert-LeftMarginConverter", True)
            Return Nothing
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' This throw is caught straight away, so every ConvertBack call writes an error log
            ' entry and returns Nothing.
            Throw New NotImplementedException("LeftMarginConverter, ConvertBack not implemented")
        Catch ex As Exception
            LogManager.logError(ex, "ConvertBack-LeftMarginConverter", True)
            Return Nothing
        End Try
    End Function
End Class

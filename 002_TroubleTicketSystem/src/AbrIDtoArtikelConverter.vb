Imports System.Globalization
Imports System.Windows.Data
Public Class AbrIDtoArtikelConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The record number goes unquoted into the filter; the third column of the first matching
        ' row is returned.
        Return ActivityForm.DataBase.getTable("BillingArticle").Select("BillingArticleID=" & value)(0)(2)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The article code is quoted for a text match; the first column of the first match is
        ' returned.
        Return ActivityForm.DataBase.getTable("BillingArticle").Select("ArticleID='" & value & "'")(0)(0)
    End Function
End Class

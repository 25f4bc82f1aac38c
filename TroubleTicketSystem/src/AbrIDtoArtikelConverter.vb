Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Public Class AbrIDtoArtikelConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The record number goes into the filter as a whole number; the third column of the first
        ' matching row is returned, and no number or no matching row gives no value.
        If Not IsNumeric(value) Then Return DependencyProperty.UnsetValue
        Dim rows As DataRow() = ActivityForm.DataBase.getTable("BillingArticle").Select("BillingArticleID=" & CInt(value))
        If rows.Length = 0 Then Return DependencyProperty.UnsetValue
        Return rows(0)(2)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The article code is quoted for a text match (quotes doubled); the first column of the
        ' first match is returned, and an unknown code is a conversion error.
        Dim rows As DataRow() = ActivityForm.DataBase.getTable("BillingArticle").Select("ArticleID='" & Replace(value, "'", "''") & "'")
        If rows.Length = 0 Then Return DependencyProperty.UnsetValue
        Return rows(0)(0)
    End Function
End Class

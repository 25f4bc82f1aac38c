Imports System.Windows
Imports System.Windows.Media

Public Class VisualTreeHelpers
    ''' <summary>
    ''' The first element of type T named childName below parent in the visual tree, searched depth
    ''' first; Nothing when there is none. An empty name takes the first T.
    ''' </summary>
    Public Shared Function FindChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
        If parent Is Nothing Then Return Nothing
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            Dim element = TryCast(child, FrameworkElement)
            If TypeOf child Is T AndAlso (String.IsNullOrEmpty(childName) OrElse (element IsNot Nothing AndAlso element.Name = childName)) Then
                Return CType(child, T)
            End If
            Dim found As T = FindChild(Of T)(child, childName)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
End Class

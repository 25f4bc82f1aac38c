' Finds the on-screen container of a DataGrid cell by row and column index. GetCell takes the row
' from GetRow, walks its visual tree to the cells presenter and asks it for the column. Both steps
' scroll and ask once more when virtualization has not yet created a container.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media

Public Class dataGridCellModifier
    Public Shared Function GetCell(dg As DataGrid, row As Integer, column As Integer) As DataGridCell
        Dim datagridrow = dataGridCellModifier.GetRow(dg, row)
        If datagridrow IsNot Nothing Then
            Try

                ' A row without visual children has no presenter to search yet.
                If VisualTreeHelper.GetChildrenCount(datagridrow) = 0 Then
                    Return Nothing
                End If

                ' Expects a Border wrapping a grid whose first child is the presenter; any other
                ' layout fails a cast, which the outer Catch turns into Nothing.
                Dim presenter = DirectCast(DirectCast(DirectCast(VisualTreeHelper.GetChild(datagridrow, 0), Border).Child, SelectiveScrollingGrid).Children(0), DataGridCellsPresenter)

                Dim cell As New DataGridCell
                Try
                    cell = DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                Catch ex As Exception

                End Try


                ' A virtualized column has no container until scrolled into view, so scroll to the
                ' row's item, lay out and ask again; the result may still be Nothing.
                If IsNothing(cell) Then
                    dg.ScrollIntoView(datagridrow.Item, dg.Columns(column))
                    datagridrow.UpdateLayout()
                    cell = DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
                End If

                Return cell
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    Public Shared Function GetRow(dg As DataGrid, index As Integer) As DataGridRow
        Dim row As DataGridRow = DirectCast(dg.ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)
        If row Is Nothing Then
            ' An out-of-range index throws here; GetCell calls this outside its Try, so the
            ' exception reaches GetCell's caller.
            dg.ScrollIntoView(dg.Items(index))
            row = DirectCast(dg.ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)
        End If
        Return row
    End Function
End Class

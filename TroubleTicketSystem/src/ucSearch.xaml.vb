Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports RBControl
Imports RBControl.DBs
Imports RBControl.ACLs
Public Class ucSearch


    Private DataBase As TroubleTicketDB = DataBaseManager.DataBase(TroubleTicketACL.RootNameSpace)


    'Brush Converter for Designing FilterBorder Colour
    Dim bcEXP As New System.Windows.Media.BrushConverter() 'Brush Converter for ColorEditings
    Dim bbcolor As Brush = bcEXP.ConvertFrom("#FFA5E194")

    Dim filterNo As Integer = 0
    Dim ItemList As New List(Of Grid)
    Private bindingSource As BindingListCollectionView

    'System timer for Delay of applying filters
    Private WithEvents tmeApplyFilter As New System.Windows.Forms.Timer

    'Tabelle die verwendet wird
    Public tabName As String = ""

    'Constructor um Filter Hinzuzufügen
    Sub New(ByVal tableName As String, Optional ByVal Filter As String = "")
        InitializeComponent()

        ' Must be set before add_Filter, which reads the table's columns by this name.
        tabName = tableName


        add_Filter()


        ' The 500 ms delay collapses bursts of changes into one filter run. The Windows Forms
        ' timer ticks on the thread that created it, so the tick can touch the controls directly.
        tmeApplyFilter.Interval = 500

    End Sub

    'Function to delete a Filter
    Private Sub filterDel_Click(sender As Button, e As RoutedEventArgs)
        Dim filterGrid As Grid
        filterGrid = sender.Parent
        ' The button's parent is the row Grid, whose parent is the Border held by the stack panel.
        stackPnlFilters.Children.Remove(filterGrid.Parent)


        'Fitlerbox zum anzeigen bringen

        'Neue Bedingung des Spaltens
        If stackPnlFilters.Children.Count = 1 Then

            Dim BorGrid As Grid
            BorGrid = CType(stackPnlFilters.Children(0), Border).Child

            For Each ds As Object In BorGrid.Children
                If ds.name = "leftMiddleCont" Then
                    ds.Margin = New Thickness(22, ds.Margin.Top, ds.Margin.Right, ds.Margin.Bottom)
                End If

                If ds.Name = "leftContDelete" Then
                    ds.Visibility = Visibility.Hidden
                End If

                If ds.Name = "rightMiddleCont" Then
                    ds.Visibility = Visibility.Hidden
                End If

                If ds.Name = "leftContAdd" Then
                    ds.Visibility = Visibility.Visible
                    ds.Margin = New Thickness(0, 0, 0, 0)
                End If

            Next
        ElseIf CType(stackPnlFilters.Children(stackPnlFilters.Children.Count - 1), Border).BorderThickness.Bottom = 0 Then
            ' The last row was deleted: the new last row takes its bottom edge and add button, as
            ' add_Filter lays out the last row, and shows no connector.
            Dim lastBorder As Border = stackPnlFilters.Children(stackPnlFilters.Children.Count - 1)
            lastBorder.BorderThickness = New Thickness(1, 1, 1, 1)
            For Each ds As Object In CType(lastBorder.Child, Grid).Children
                If ds.Name = "leftMiddleCont" Then ds.Margin = New Thickness(ds.Margin.Left + 22, ds.Margin.Top, ds.Margin.Right, ds.Margin.Bottom)
                If ds.Name = "rightMiddleCont" Then ds.Visibility = Visibility.Hidden
                If ds.Name = "leftContAdd" Then
                    ds.Visibility = Visibility.Visible
                    ds.Margin = New Thickness(22, 0, 0, 0)
                End If
            Next
        End If


        'Starten der Filterung
        tmeApplyFilter.Start()

    End Sub

    'Function to activate and deactivate a Filter
    Private Sub filterActivated(sender As CheckBox, e As RoutedEventArgs)
        sender.ToString()


        Dim filterGrid As Grid
        Dim filterMiddle As New Expander
        Dim filterRightSide As New TextBox
        Dim filterRightMiddle As New Expander


        filterGrid = sender.Parent

        For Each ds As Object In filterGrid.Children
            'Überprüfen welches Element zurückgegeben wird
            If ds.Name = "middleCont" Then
                filterMiddle = ds
            End If

            If ds.Name = "rightCont" Then
                filterRightSide = ds
            End If

            If ds.name = "rightMiddleCont" Then
                filterRightMiddle = ds
            End If


        Next

        'Abhängig ob der Checkbtn True oder False zurückgibt wird gleichzeitig das Einschalten und Ausschalten bewerkstelligt
        If sender.IsChecked Then
            filterMiddle.IsEnabled = True
            filterRightSide.IsEnabled = True
            filterRightMiddle.IsEnabled = True
        Else
            filterMiddle.IsEnabled = False
            filterMiddle.IsExpanded = False
            filterRightSide.IsEnabled = False
            filterRightMiddle.IsEnabled = False
            filterRightMiddle.IsExpanded = False
        End If


        'Starten der Filterung
        tmeApplyFilter.Start()

    End Sub

    'If expander is closing, show the selected Columns
    Private Sub expFilter_Collapsed(sender As Expander, e As RoutedEventArgs)
        Dim filterColGrd As Grid = sender.Content
        Dim chbxValues As String = ""


        ' The expander content must hold only StackPanels of CheckBoxes, or these casts fail.
        For Each resItems As StackPanel In filterColGrd.Children
            For Each CBs As CheckBox In resItems.Children
                If CBs.IsChecked Then
                    chbxValues += CBs.Content & ", "
                End If
            Next
        Next
        ' If no column is checked, the header keeps its previous text. For example, "A, B, " is
        ' shortened to "A, B".
        If chbxValues <> "" Then
            chbxValues = chbxValues.Substring(0, chbxValues.LastIndexOf(","))

            Dim txtBox As New TextBlock
            txtBox.TextTrimming = TextTrimming.CharacterEllipsis
            txtBox.Text = chbxValues
            sender.Header = txtBox

        End If
    End Sub

    'Function to Change theHeader of the Expander to the actual conditions
    Private Sub radBtn_Checked(sender As RadioButton, e As RoutedEventArgs)

        Dim headerString As String = ""
        Dim sndParent As StackPanel
        Dim parentExpander As Expander
        headerString = sender.Content
        sndParent = sender.Parent
        parentExpander = sndParent.Parent


        parentExpander.Header = headerString

        tmeApplyFilter.Start()

    End Sub

    'Function for expanding the right part of the filter item
    Private Sub rightMiddleCont_Expanded(sender As Expander, e As RoutedEventArgs)

        ' Runs only on the first expand. The Tag then changes to "Opened", so later expands keep
        ' the user's choice.
        If sender.Tag = "NeverOpened" Then
            Dim expandContent As StackPanel
            Dim firstRadioButton As RadioButton

            expandContent = sender.Content
            firstRadioButton = expandContent.Children(0)

            firstRadioButton.IsChecked = True

            sender.Tag = "Opened"
        End If
    End Sub

    Sub add_Filter()
        Try
            ' Instanz von Border erstllen und BorderBrush und Groerue definieren
            Dim filterBorder As New Border
            ' Instanz von Grid erstellen, Grid ist das Oberste GUI Element
            Dim filterGrid As New Grid

            'Definiert die Farbe des Randes
            filterBorder.BorderBrush = bbcolor
            ' There is no bottom edge, so stacked rows share one line. Only the last row gets a
            ' bottom edge.
            filterBorder.BorderThickness = New Thickness(1, 1, 1, 0)
            filterBorder.HorizontalAlignment = HorizontalAlignment.Stretch

            '##### LEFT #####
            'Button für löschen des Filters mit Delegate hinzugefügt
            'Wird benötigt um von der linken Seite aus löschen zu können
            Dim filterDelLeftBtn As New Button
            filterDelLeftBtn.Width = 20
            filterDelLeftBtn.Height = 20
            Dim btnDelImage As New Image
            Dim deleteBit As New BitmapImage
            deleteBit.BeginInit()
            deleteBit.UriSource = New Uri("pack://application:,,,/TTS_Ribbon;component/Images/dialog-cancel-3.png")
            deleteBit.EndInit()
            btnDelImage.Source = deleteBit
            filterDelLeftBtn.Content = btnDelImage
            filterDelLeftBtn.HorizontalAlignment = HorizontalAlignment.Left
            filterDelLeftBtn.Foreground = Brushes.Blue
            filterDelLeftBtn.Name = "leftContDelete"
            'Add click event of Left Button
            AddHandler filterDelLeftBtn.Click, AddressOf filterDel_Click
            ' The first row gets no visible delete button, so at least one row always remains.
            If stackPnlFilters.Children.Count = 0 Then
                filterDelLeftBtn.Visibility = Visibility.Hidden
            End If

            'Button um einen neuen Filter hinzuzufügen
            Dim filterAddLeftBtn As New Button
            filterAddLeftBtn.Width = 20
            filterAddLeftBtn.Height = 20
            Dim btnAddImage As New Image
            Dim addBit As New BitmapImage
            addBit.BeginInit()
            addBit.UriSource = New Uri("pack://application:,,,/TTS_Ribbon;component/Images/add.png")
            addBit.EndInit()
            btnAddImage.Source = addBit
            filterAddLeftBtn.Content = btnAddImage
            filterAddLeftBtn.HorizontalAlignment = HorizontalAlignment.Left
            filterAddLeftBtn.Foreground = Brushes.Blue
            filterAddLeftBtn.Name = "leftContAdd"
            AddHandler filterAddLeftBtn.Click, AddressOf add_Filter


            ' ##### MIDDLE #####
            'Checkbox um den Filter zu aktivieren und zu deaktivieren (standart aktiv)
            Dim filterLeftMiddle As New CheckBox
            filterLeftMiddle.Width = 100
            filterLeftMiddle.Height = 20
            filterLeftMiddle.HorizontalAlignment = HorizontalAlignment.Left
            filterLeftMiddle.Content = "Filter aktivieren"
            filterLeftMiddle.Margin = New Thickness(22, 0, 0, 0)
            filterLeftMiddle.Name = "leftMiddleCont"
            filterLeftMiddle.IsChecked = True
            AddHandler filterLeftMiddle.Checked, AddressOf filterActivated
            AddHandler filterLeftMiddle.Unchecked, AddressOf filterActivated

            ' ##### RIGHT #####
            'Right Conditoion Of Filter
            Dim filterConditionButton As New Expander
            filterConditionButton.Width = 100
            filterConditionButton.HorizontalAlignment = HorizontalAlignment.Right
            filterConditionButton.Name = "rightMiddleCont"


            Dim innerStackPanel As New StackPanel


            ' The upper bound is 3, so there are four buttons, one per connector.
            Dim radbtn(3) As RadioButton

            For i As Integer = 0 To radbtn.Count - 1
                radbtn(i) = New RadioButton
                radbtn(i).GroupName = "ConnectorType"
                radbtn(i).Width = 80
                radbtn(i).Height = 20

                innerStackPanel.Children.Add(radbtn(i))
                AddHandler radbtn(i).Checked, AddressOf radBtn_Checked
            Next

            radbtn(0).Content = "und"
            radbtn(1).Content = "oder"
            radbtn(2).Content = "und nicht"
            radbtn(3).Content = "oder nicht"

            'Add inner Panel to expander
            filterConditionButton.Content = innerStackPanel

            filterConditionButton.Tag = "NeverOpened"

            'Add Call function to Expander
            AddHandler filterConditionButton.Expanded, AddressOf rightMiddleCont_Expanded

            'Check the first Button
            radbtn(0).IsChecked = True


            'Condition functional code
            Dim newFilterTable As New Expander


            newFilterTable.Width = 300


            Dim columnSelectGridttl As New Grid
            columnSelectGridttl.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            columnSelectGridttl.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            Dim ColTable As New StackPanel
            Dim ColTable2 As New StackPanel




            For Each DbColumn In DataBase.getTable(tabName).Columns

                Dim CheckBox As New CheckBox

                Dim index As Integer = DataBase.getTable(tabName).Columns.IndexOf(DbColumn.ColumnName)


                CheckBox.Tag = index
                CheckBox.Content = DbColumn.ColumnName

                AddHandler CheckBox.Checked, AddressOf filterCheckBox_Checked
                AddHandler CheckBox.Unchecked, AddressOf filterCheckBox_Checked

                ' The division gives a fractional result, so with 5 columns the half is 2.5.
                ' Indices 0 to 2 go left and 3 to 4 go right.
                If index < DataBase.getTable(tabName).Columns.Count / 2 Then
                    ColTable.Children.Add(CheckBox)
                Else
                    ColTable2.Children.Add(CheckBox)
                End If
            Next

            'To Top Column Grid add both StackLayout and Set it as the Column
            columnSelectGridttl.Children.Add(ColTable)
            columnSelectGridttl.Children.Add(ColTable2)
            Grid.SetColumn(ColTable, 0)
            Grid.SetColumn(ColTable2, 1)


            newFilterTable.Content = columnSelectGridttl
            newFilterTable.Tag = filterNo
            newFilterTable.Name = "middleCont"

            AddHandler newFilterTable.Collapsed, AddressOf expFilter_Collapsed


            'Textbox to write the conditoin Value
            Dim txtBxRight As New TextBox
            txtBxRight.Width = 112
            txtBxRight.Height = 23
            txtBxRight.HorizontalAlignment = HorizontalAlignment.Right
            txtBxRight.Margin = New Thickness(0, 0, 105, 0)
            txtBxRight.Name = "rightCont"
            AddHandler txtBxRight.TextChanged, AddressOf rightCont_TextChanged


            ' ## JOIN ALL ##

            'Add Items to Grid
            filterGrid.Children.Add(filterDelLeftBtn)
            filterGrid.Children.Add(filterAddLeftBtn)
            filterGrid.Children.Add(filterLeftMiddle)
            filterGrid.Children.Add(newFilterTable)
            filterGrid.Children.Add(txtBxRight)
            filterGrid.Children.Add(filterConditionButton)

            filterBorder.Child = filterGrid


            'Add a Tag to grid with the according number
            filterGrid.Tag = filterNo

            'Add Grid to itemList
            ItemList.Add(filterGrid)

            'Add filter to Filter Stack
            stackPnlFilters.Children.Add(filterBorder)


            'Ändern und anpassen der bestehenden Filter
            Dim firstBorder As Border
            Dim lastBorder As Border

            firstBorder = stackPnlFilters.Children(0)
            lastBorder = stackPnlFilters.Children(stackPnlFilters.Children.Count - 1)

            'Neue Bedingung des Spaltens
            If stackPnlFilters.Children.Count < 2 Then

                firstBorder.BorderThickness = New Thickness(1, 1, 1, 1)

                Dim FirstBorderGrid As Grid
                FirstBorderGrid = firstBorder.Child

                For Each ds In FirstBorderGrid.Children
                    If ds.Name = "rightMiddleCont" Then
                        ds.Visibility = Visibility.Hidden
                    End If
                Next
            Else
                Dim LastBorderGrid As Grid
                LastBorderGrid = lastBorder.Child

                For Each ds In LastBorderGrid.Children
                    If ds.Name = "leftMiddleCont" Then
                        ds.Margin = New Thickness(ds.Margin.Left + 22, ds.Margin.Top, ds.Margin.Right, ds.Margin.Bottom)
                    End If

                    If ds.Name = "rightMiddleCont" Then
                        ds.Visibility = Visibility.Hidden
                    End If

                    If ds.Name = "leftContDel" And stackPnlFilters.Children.Count > 1 Then
                        ds.Visibility = Visibility.Visible
                    End If

                    If ds.Name = "leftContAdd" Then
                        ds.Visibility = Visibility.Visible
                        ds.Margin = New Thickness(22, 0, 0, 0)
                    End If

                Next

                firstBorder.BorderThickness = New Thickness(1, 1, 1, 0)
                Dim FirstBorderGrid As Grid
                FirstBorderGrid = firstBorder.Child

                For Each ds In FirstBorderGrid.Children
                    If ds.Name = "leftMiddleCont" And stackPnlFilters.Children.Count = 2 Then
                        ds.Margin = New Thickness(ds.Margin.Left + 22, ds.Margin.Top, ds.Margin.Right, ds.Margin.Bottom)
                    End If

                    If ds.Name = "leftContDelete" Then
                        ds.Visibility = Visibility.Visible
                    End If

                Next

                ' The new row is now last and needs the closing bottom edge.
                lastBorder.BorderThickness = New Thickness(1, 1, 1, 1)

                Dim sndLastBorder As Border
                sndLastBorder = stackPnlFilters.Children(stackPnlFilters.Children.Count - 2)
                sndLastBorder.BorderThickness = New Thickness(1, 1, 1, 0)

                Dim secLastBorderGrid As Grid
                secLastBorderGrid = sndLastBorder.Child

                For Each ds In secLastBorderGrid.Children
                    If ds.Name = "rightMiddleCont" Then
                        ds.Visibility = Visibility.Visible
                    End If

                    If ds.name = "leftMiddleCont" Then
                        ds.Margin = New Thickness(ds.Margin.Left - 22, ds.Margin.Top, ds.Margin.Right, ds.Margin.Bottom)
                    End If

                    ' Only the last row keeps the add button. The previous last row gains a
                    ' visible connector because a row now follows it.
                    If ds.Name = "leftContAdd" Then
                        ds.Visibility = Visibility.Hidden
                    End If
                Next
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        ' This runs even if building the row failed, so row numbers can skip values.
        filterNo += 1
    End Sub

    Sub clear_All()

        ' Only rebuilds when rows exist. It always leaves exactly one fresh row.
        If stackPnlFilters.Children.Count > 0 Then
            stackPnlFilters.Children.Clear()
            add_Filter()
        End If

        'Starten der Filterung
        tmeApplyFilter.Start()
    End Sub


    'Event for DoubleClick on a Result with defined Data
    Public Event dtaGridDoubleClick(ByVal currentRow As DataRow)


    Private Sub grdSplitHorizontal_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs) Handles grdSplitHorizontal.DragCompleted
        ' The splitter resizes the filter area's maximum height, which is kept from going below
        ' zero.
        If scrlView.MaxHeight + e.VerticalChange > 0 Then
            scrlView.MaxHeight += e.VerticalChange
        Else
            scrlView.MaxHeight = 0
        End If
    End Sub

    Private Sub rightCont_TextChanged(sender As TextBox, e As TextChangedEventArgs)
        ' Stopping first makes the 500 ms countdown begin again, so filtering waits for a pause in
        ' typing.
        tmeApplyFilter.Stop()
        tmeApplyFilter.Start()
    End Sub

    Private Sub filterCheckBox_Checked(sender As CheckBox, e As RoutedEventArgs)
        tmeApplyFilter.Start()
    End Sub


    'Timer for storing the filters
    Private Sub tmeApplyFilter_Tick(sender As Object, e As EventArgs) Handles tmeApplyFilter.Tick

        Dim filterString As String = ""
        Dim connector As String = ""

        ' Every child of the stack panel must be a Border whose Child is a filter Grid, or the
        ' cast fails.
        For Each ds As Border In stackPnlFilters.Children

            'lokale Variablendefinierung
            Dim filterCondition As String = ""
            Dim filterConnector As String = ""
            Dim filterActive As Boolean = False
            Dim filterColumnColl As New Dictionary(Of String, String)
            Dim filterGrd As Grid

            'Bindung der Grids un Expander in eine Collection
            filterGrd = ds.Child

            ' Children are found by Name, so these names must match the ones given in add_Filter.
            For Each elem As Object In filterGrd.Children
                Select Case elem.Name
                    Case "rightCont"
                        filterCondition = elem.Text
                    Case "leftMiddleCont"
                        filterActive = elem.isChecked
                    Case "rightMiddleCont"
                        ' The connector is read back from the expander header, so the header text
                        ' must stay exactly one of the four radio button captions. Any other
                        ' header leaves the connector empty.
                        Dim headerR As String = elem.Header
                        Select Case headerR
                            Case "und"
                                filterConnector = " AND "
                            Case "oder"
                                filterConnector = " OR "
                            Case "und nicht"
                                filterConnector = " AND NOT "
                            Case "oder nicht"
                                filterConnector = " OR NOT "
                        End Select

                    Case "middleCont"
                        Dim filterGridMid As Grid = elem.Content


                        For Each item As StackPanel In filterGridMid.Children
                            For Each checkbx As CheckBox In item.Children
                                If checkbx.IsChecked Then
                                    Try
                                        ' The Tag holds the column index set in add_Filter, used
                                        ' here to look up the data type. Any exception while
                                        ' adding is swallowed, so that column is simply skipped.
                                        filterColumnColl.Add(checkbx.Content, DataBase.getTable(tabName).Columns.Item(checkbx.Tag).DataType.Name)
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        Next

                End Select
            Next

            'Überprüfen ob der Filter aktiv ist
            If filterActive = True And filterCondition <> "" And filterColumnColl.Count <> 0 Then
                Dim filterCollString As String = ""
                For Each colltext In filterColumnColl
                    ' Int32 columns match only when the text is numeric. Non-numeric text adds
                    ' nothing for them, and column types other than Int32, String and DateTime are
                    ' never searched.
                    If IsNumeric(filterCondition) And colltext.Value = "Int32" Then
                        filterCollString += "[" & colltext.Key & "] = " & filterCondition & " OR "
                        'Filterstring if user type Text Left or Right side
                    ElseIf colltext.Value = "String" Then
                        ' No wildcards are added, so the text must match the whole value unless
                        ' the user types * or % themselves. Apostrophes are doubled to stay inside
                        ' the quoted literal.
                        filterCollString += "[" & colltext.Key & "] LIKE '" & filterCondition.Replace("'", "''") & "' OR "
                    ElseIf colltext.Value = "DateTime" Then
                        ' Dates are compared through their string form, so the text must match how
                        ' the value converts to a string.
                        filterCollString += "CONVERT([" & colltext.Key & "], System.String) LIKE '" & filterCondition.Replace("'", "''") & "' OR "

                    End If
                Next
                If filterCollString <> "" Then
                    ' Drops the trailing "OR " after the last column. For example, "[A] = 5 OR [B]
                    ' = 5 OR " becomes "([A] = 5 OR [B] = 5 )". The row's connector is then
                    ' appended. The OR group is wrapped in parentheses, so a connector joins whole
                    ' rows.
                    filterCollString = "(" & filterCollString.Substring(0, filterCollString.LastIndexOf("OR")) & ")"
                    filterCollString += filterConnector

                    filterString += filterCollString

                    ' Remembers only the connector of the most recent contributing row, which is
                    ' the one the final trim removes.
                    connector = filterConnector
                End If

            End If

        Next

        ' Cuts off the connector appended by the last row that contributed, so the expression does
        ' not end in a dangling AND/OR. For example, "([Name] LIKE 'x' ) AND ([Id] = 5 ) AND "
        ' becomes "([Name] LIKE 'x' ) AND ([Id] = 5 )".
        filterString = filterString.Substring(0, filterString.LastIndexOf(connector))


        ' A new view is built on every tick from the full table, and it replaces the grid's
        ' source. Text the filter expression cannot take is logged and leaves the result as it is.
        Try
            Dim resultView As DataView = New DataView(DataBase.getTable(tabName), filterString, "", DataViewRowState.CurrentRows)
            dtaGridResult.ItemsSource = New BindingListCollectionView(resultView)
        Catch ex As Exception
            LogManager.logError(ex, "Filter " & filterString, True)
        End Try

        'stopp des Timers
        tmeApplyFilter.Stop()
    End Sub

    'Datagrid Doppelklick auf Ergebnis
    Private Sub dtaGridResult_MouseDoubleClick(sender As DataGrid, e As MouseButtonEventArgs) Handles dtaGridResult.MouseDoubleClick
        ' CurrentItem is a DataRowView here, and its Row is what the host receives.
        If Not IsNothing(sender.Items.CurrentItem) AndAlso Not IsNothing(sender.Items.CurrentItem.Row) Then
            RaiseEvent dtaGridDoubleClick(sender.Items.CurrentItem.Row)
        End If
    End Sub

End Class

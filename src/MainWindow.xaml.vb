' Lets the user browse and edit the rows of one database table through a CollectionViewSource
' resource declared in the window's markup. Window_Loaded points DataDirectory at the user's
' application-data folder, fills the dataset resource through the table adapter and moves the view
' to the first row, so it must run before any other handler touches the three fields. Navigation
' buttons move the view's current position, and the label reports that position. Additions, edits
' and deletions stay in the in-memory dataset until Save writes them through the adapter and
' refills, or Cancel rejects them. Typing in the search box replaces the table's rows with the
' adapter's Search result.
Imports CodeSave.DatabaseDataSet
Imports CodeSave.DatabaseDataSetTableAdapters

Class MainWindow
    Private DatabaseDataSet As Global.CodeSave.DatabaseDataSet
    Private DatabaseDataSetTableTableAdapter As Global.CodeSave.DatabaseDataSetTableAdapters.TableTableAdapter
    Private TableViewSource As System.Windows.Data.CollectionViewSource

    ''' <summary>
    ''' The view's position is zero-based, so 1 is added: position 0 of 5 rows shows "Record 1 Of
    ''' 5", and an empty view (position -1) shows "Record 0 Of 0".
    ''' </summary>
    Private Sub UpdateRecordView()
        RecordViewLabel.Content = String.Format("You Are Viewing Record {0} Of {1}", TableViewSource.View.CurrentPosition + 1, DatabaseDataSet.Table.Count())
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Set before the adapter is created and filled, so the value is in place when the adapter
        ' first opens its connection.
        AppDomain.CurrentDomain.SetData("DataDirectory", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))

        DatabaseDataSet = CType(FindResource("DatabaseDataSet"), Global.CodeSave.DatabaseDataSet)
        ' Load data into the table Table. You can modify this code as needed.
        DatabaseDataSetTableTableAdapter = New Global.CodeSave.DatabaseDataSetTableAdapters.TableTableAdapter()
        DatabaseDataSetTableTableAdapter.Fill(DatabaseDataSet.Table)
        TableViewSource = CType(FindResource("TableViewSource"), System.Windows.Data.CollectionViewSource)
        ' Starts on the first row, so position and label begin at record 1 rather than before the
        ' first item.
        TableViewSource.View.MoveCurrentToFirst()

        UpdateRecordView()
    End Sub

    Private Sub Window_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Lets the window be dragged by a left press anywhere that does not handle the press
        ' itself.
        Me.DragMove()
    End Sub

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub MinimiseButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MinimiseButton.Click
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub FirstButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles FirstButton.Click
        ' The navigation handlers do not call UpdateRecordView themselves; the label is refreshed
        ' by the handlers that do, such as TableDataGrid_SelectionChanged.
        TableViewSource.View.MoveCurrentToFirst()
    End Sub

    Private Sub PrevButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PrevButton.Click
        ' Without this guard, moving back from position 0 would leave the view before its first
        ' item, at position -1.
        If (TableViewSource.View.CurrentPosition > 0) Then
            TableViewSource.View.MoveCurrentToPrevious()
        End If
    End Sub

    Private Sub NextButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NextButton.Click
        ' With 5 rows, Next moves from positions 0 to 3 and does nothing at position 4, so the
        ' view never moves past the last item.
        If (TableViewSource.View.CurrentPosition < (DatabaseDataSet.Table.Count() - 1)) Then
            TableViewSource.View.MoveCurrentToNext()
        End If
    End Sub

    Private Sub LastButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LastButton.Click
        TableViewSource.View.MoveCurrentToLast()
    End Sub

    Private Sub NewButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles NewButton.Click
        ' The row is appended to the table, and MoveCurrentToLast selects it on the assumption
        ' that the view shows rows in table order.
        Dim newRow As TableRow = DatabaseDataSet.Table.NewTableRow()
        DatabaseDataSet.Table.AddTableRow(newRow)
        TableViewSource.View.MoveCurrentToLast()
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DeleteButton.Click
        ' The position is -1 when nothing is current. Delete only marks the row, so the removal
        ' stays pending until Save or is undone by Cancel.
        If (TableViewSource.View.CurrentPosition > -1) Then
            Dim rowView As System.Data.DataRowView = CType(TableViewSource.View.CurrentItem, System.Data.DataRowView)
            Dim row As TableRow = CType(rowView.Row, TableRow)
            row.Delete()
            UpdateRecordView()
        End If
    End Sub

    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SaveButton.Click
        Try
            ' Update is skipped when nothing is pending. On success Update sends inserts, updates
            ' and deletes, then Fill reloads the table. If either throws, the message is shown,
            ' the search text is kept, and pending changes stay in the dataset.
            If DatabaseDataSet.HasChanges() Then
                DatabaseDataSetTableTableAdapter.Update(DatabaseDataSet)
                DatabaseDataSetTableTableAdapter.Fill(DatabaseDataSet.Table)
            End If
            ' Setting Text raises SearchBox_TextChanged when the box was not already empty, and Search
            ' reloads the table, so it runs only once the changes are written.
            SearchBox.Text = "" 'Clears the search box when the user changes the code, meaning failures now won't lead to data loss
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        UpdateRecordView()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelButton.Click
        ' This reverts every edit since the last Fill or Update: added rows are dropped, and
        ' deleted or edited rows return to their loaded values.
        DatabaseDataSet.RejectChanges()
        UpdateRecordView()
    End Sub

    Private Sub TableDataGrid_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TableDataGrid.SelectionChanged
        UpdateRecordView()
        ' CurrentItem is Nothing when the view is empty, and ScrollIntoView needs an item.
        If (TableViewSource.View.CurrentItem IsNot Nothing) Then
            TableDataGrid.ScrollIntoView(TableViewSource.View.CurrentItem)
        End If
    End Sub

    Private Sub CopyButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CopyButton.Click
        ' Copies the whole code text, whatever the user had selected, and leaves the text box
        ' fully selected.
        CodeTextBox.SelectAll()
        CodeTextBox.Copy()
    End Sub

    Private Sub PrintButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles PrintButton.Click
        ' The arguments are placed in this order: title banner, name, description, notes banner,
        ' notes, code banner, code. Each part is separated by two newlines.
        RichTextBox1.AppendText(String.Format("{7}{1}{1}{5}{1}{1}{6}{1}{1}{0}{1}{1}{2}{1}{1}{3}{1}{1}{4}", "● ● ● ● ● NOTES ● ● ● ● ●", vbNewLine, NotesTextBox.Text, "● ● ● ● ● CODE ● ● ● ● ●", CodeTextBox.Text, NameTextBox.Text, DescriptionTextBox.Text, "● ● ● ● ● CodeSaviour Code Print ● ● ● ● ●"))
        Dim dialog As New System.Windows.Controls.PrintDialog()
        If dialog.ShowDialog() = True Then
            Dim fd As System.Windows.Documents.FlowDocument = RichTextBox1.Document
            fd.PageWidth = dialog.PrintableAreaWidth
            fd.PageHeight = dialog.PrintableAreaHeight
            ' Reads the PageWidth just set, so the text flows in one column as wide as the
            ' printable area.
            fd.ColumnWidth = RichTextBox1.Document.PageWidth
            fd.PagePadding = New System.Windows.Thickness(30, 50, 20, 30)
            fd.LineHeight = 1
            dialog.PrintDocument(CType(RichTextBox1.Document, System.Windows.Documents.IDocumentPaginatorSource).DocumentPaginator, "CodeSaviour Printout")
        End If
        ' Runs whether the dialog was accepted or cancelled, so the next print does not repeat
        ' earlier text.
        RichTextBox1.Document.Blocks.Clear()
    End Sub

    Private Sub AboutLoot_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AboutLoot.Click
        ' Process.Start hands the address to the shell, which opens it in the default handler.
        System.Diagnostics.Process.Start("www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID")
    End Sub

    Private Sub AboutHQ_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AboutHQ.Click
        System.Diagnostics.Process.Start("www.vendor-home.example")
    End Sub

    Private Sub AboutCnet_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles AboutCnet.Click
        System.Diagnostics.Process.Start("http://download.cnet.com/windows/sample-publisher/3260-20_4-10000000.html")
    End Sub

    Private Sub SearchBox_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles SearchBox.TextChanged
        ' Search refills the table from the database, so the view is moved back to the first match
        ' and the label is recomputed for the new row count.
        DatabaseDataSetTableTableAdapter.Search(DatabaseDataSet.Table, SearchBox.Text)
        TableViewSource.View.MoveCurrentToFirst()
        UpdateRecordView()
    End Sub

End Class

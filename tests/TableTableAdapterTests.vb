Imports CodeSave.DatabaseDataSetTableAdapters
Imports Xunit

' These tests set DataDirectory, which is one value for the whole process, so they stay in one class.
Public Class TableTableAdapterTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each gets its own random folder and database
    ''' file.
    ''' </summary>
    Private ReadOnly Folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())
    Private ReadOnly DataSet As New DatabaseDataSet()
    Private ReadOnly Adapter As TableTableAdapter

    ' Each test starts on a new folder and loads the records as Window_Loaded does.
    Public Sub New()
        System.IO.Directory.CreateDirectory(Folder)
        ' Pooled connections keep the file of the earlier DataDirectory.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        ' Must come before the adapter is made, since its constructor opens the file named by this
        ' value.
        AppDomain.CurrentDomain.SetData("DataDirectory", Folder)
        Adapter = New TableTableAdapter()
        Adapter.Fill(DataSet.Table)
    End Sub

    ''' <summary>
    ''' The optional fields default to empty strings, so only Name varies unless a test passes more.
    ''' </summary>
    Private Sub AddRecord(ByVal name As String, Optional ByVal description As String = "", Optional ByVal code As String = "", Optional ByVal notes As String = "")
        Dim row As DatabaseDataSet.TableRow = DataSet.Table.NewTableRow()
        row("Name") = name
        row("Description") = description
        row("Code") = code
        row("Notes") = notes
        DataSet.Table.AddTableRow(row)
    End Sub

    ' Saves as SaveButton_Click does.
    Private Sub Save()
        ' Skips both calls when nothing changed, such as right after a Fill.
        If DataSet.HasChanges() Then
            Adapter.Update(DataSet)
            ' Reloading swaps the negative Ids of new rows for those SQLite assigned, so later
            ' edits and deletes, which match on Id, reach the right record.
            Adapter.Fill(DataSet.Table)
        End If
    End Sub

    ' The records as a new start reads them back.
    Private Shared Function Reload() As DatabaseDataSet.TableDataTable
        Dim records As New DatabaseDataSet()
        ' A fresh dataset and adapter share nothing with the test's own, so only what reached the
        ' file is read back.
        Call New TableTableAdapter().Fill(records.Table)
        Return records.Table
    End Function

    <Fact>
    Public Sub StartOnAnEmptyFolderLoadsNoRecordsAndCreatesTheDatabase()
        Assert.Equal(0, DataSet.Table.Count)
        Assert.True(System.IO.File.Exists(System.IO.Path.Combine(Folder, "CodeSave.db")))
    End Sub

    <Fact>
    Public Sub NewRecordsAreSavedWithAllTheirFields()
        AddRecord("Hello", "Says hello", "Console.WriteLine(""Hello"")", "From the book")
        AddRecord("Loop", "Counts", "For i = 1 To 3", "")
        Save()

        Dim table As DatabaseDataSet.TableDataTable = Reload()
        Assert.Equal(2, table.Count)
        Assert.Equal({"Hello", "Says hello", "Console.WriteLine(""Hello"")", "From the book"}, {table.Rows(0)("Name"), table.Rows(0)("Description"), table.Rows(0)("Code"), table.Rows(0)("Notes")})
        Assert.Equal("For i = 1 To 3", table.Rows(1)("Code"))
    End Sub

    <Fact>
    Public Sub AnEditedFieldIsSaved()
        AddRecord("Hello", code:="Print 1")
        Save()
        DataSet.Table.Rows(0)("Code") = "Print 2"
        Save()

        Assert.Equal("Print 2", Reload().Rows(0)("Code"))
    End Sub

    <Fact>
    Public Sub ADeletedRecordLeavesTheCountAtOnceAndTheDatabaseOnSave()
        AddRecord("First")
        AddRecord("Second")
        Save()
        ' Rows(0) is "First", since Save reloaded the table.
        DataSet.Table.Rows(0).Delete()
        ' Count drops at once, though Rows still holds the deleted row until Save.
        Assert.Equal(1, DataSet.Table.Count)
        Save()

        Dim table As DatabaseDataSet.TableDataTable = Reload()
        Assert.Equal(1, table.Count)
        Assert.Equal("Second", table.Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub CancelRevertsEveryUnsavedChange()
        AddRecord("Kept")
        Save()
        DataSet.Table.Rows(0)("Name") = "Changed"
        DataSet.Table.Rows(0).Delete()
        AddRecord("New")
        ' Removes the added row, restores the deleted one and puts back "Kept", the value accepted
        ' by the last Save's reload.
        DataSet.RejectChanges()

        Assert.Equal(1, DataSet.Table.Count)
        Assert.Equal("Kept", DataSet.Table.Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub SearchLoadsTheRecordsWhoseNameOrDescriptionHoldTheText()
        AddRecord("Sort a list", "Uses LINQ")
        AddRecord("Read a file", "Streams text")
        ' A row whose text fields are all NULL, which only the empty search loads, giving 3 rows
        ' there.
        DataSet.Table.AddTableRow(DataSet.Table.NewTableRow())
        Save()

        ' "SORT" matches "Sort a list" because the search ignores case.
        Adapter.Search(DataSet.Table, "SORT")
        Assert.Equal("Sort a list", DataSet.Table.Rows(0)("Name"))
        Assert.Equal(1, DataSet.Table.Count)
        Adapter.Search(DataSet.Table, "stream")
        Assert.Equal("Read a file", DataSet.Table.Rows(0)("Name"))
        Assert.Equal(1, DataSet.Table.Count)
        ' No Name or Description holds this text, so Load's Clear leaves the table empty.
        Adapter.Search(DataSet.Table, "nothing like it")
        Assert.Equal(0, DataSet.Table.Count)
        Adapter.Search(DataSet.Table, "")
        Assert.Equal(3, DataSet.Table.Count)
    End Sub
End Class

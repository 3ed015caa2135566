Imports CodeSave.DatabaseDataSetTableAdapters
Imports Xunit

' These tests set DataDirectory, which is one value for the whole process, so they stay in one class.
Public Class TableTableAdapterTests
    Private ReadOnly Folder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())

    Public Sub New()
        System.IO.Directory.CreateDirectory(Folder)
        ' Pooled connections keep the file of the earlier DataDirectory.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        AppDomain.CurrentDomain.SetData("DataDirectory", Folder)
    End Sub

    ' Loads the records as Window_Loaded does.
    Private Shared Function Start(ByRef adapter As TableTableAdapter) As DatabaseDataSet
        Dim dataSet As New DatabaseDataSet()
        adapter = New TableTableAdapter()
        adapter.Fill(dataSet.Table)
        Return dataSet
    End Function

    Private Shared Sub AddRecord(ByVal dataSet As DatabaseDataSet, ByVal name As String, Optional ByVal description As String = "", Optional ByVal code As String = "", Optional ByVal notes As String = "")
        Dim row As DatabaseDataSet.TableRow = dataSet.Table.NewTableRow()
        row("Name") = name
        row("Description") = description
        row("Code") = code
        row("Notes") = notes
        dataSet.Table.AddTableRow(row)
    End Sub

    ' Saves as SaveButton_Click does.
    Private Shared Sub Save(ByVal adapter As TableTableAdapter, ByVal dataSet As DatabaseDataSet)
        If dataSet.HasChanges() Then
            adapter.Update(dataSet)
            adapter.Fill(dataSet.Table)
        End If
    End Sub

    Private Shared Function Reload() As DatabaseDataSet
        Dim adapter As TableTableAdapter = Nothing
        Return Start(adapter)
    End Function

    <Fact>
    Public Sub StartOnAnEmptyFolderLoadsNoRecordsAndCreatesTheDatabase()
        Dim adapter As TableTableAdapter = Nothing
        Dim dataSet As DatabaseDataSet = Start(adapter)

        Assert.Equal(0, dataSet.Table.Count)
        Assert.True(System.IO.File.Exists(System.IO.Path.Combine(Folder, "CodeSave.db")))
    End Sub

    <Fact>
    Public Sub NewRecordsAreSavedWithAllTheirFields()
        Dim adapter As TableTableAdapter = Nothing
        Dim dataSet As DatabaseDataSet = Start(adapter)
        AddRecord(dataSet, "Hello", "Says hello", "Console.WriteLine(""Hello"")", "From the book")
        AddRecord(dataSet, "Loop", "Counts", "For i = 1 To 3", "")
        Save(adapter, dataSet)

        Dim table As DatabaseDataSet.TableDataTable = Reload().Table
        Assert.Equal(2, table.Count)
        Assert.Equal({"Hello", "Says hello", "Console.WriteLine(""Hello"")", "From the book"}, {table.Rows(0)("Name"), table.Rows(0)("Description"), table.Rows(0)("Code"), table.Rows(0)("Notes")})
        Assert.Equal("For i = 1 To 3", table.Rows(1)("Code"))
    End Sub

    <Fact>
    Public Sub AnEditedFieldIsSaved()
        Dim adapter As TableTableAdapter = Nothing
        Dim dataSet As DatabaseDataSet = Start(adapter)
        AddRecord(dataSet, "Hello", code:="Print 1")
        Save(adapter, dataSet)
        dataSet.Table.Rows(0)("Code") = "Print 2"
        Save(adapter, dataSet)

        Assert.Equal("Print 2", Reload().Table.Rows(0)("Code"))
    End Sub

    <Fact>
    Public Sub ADeletedRecordLeavesTheCountAtOnceAndTheDatabaseOnSave()
        Dim adapter As TableTableAdapter = Nothing
        Dim dataSet As DatabaseDataSet = Start(adapter)
        AddRecord(dataSet, "First")
        AddRecord(dataSet, "Second")
        Save(adapter, dataSet)
        dataSet.Table.Rows(0).Delete()
        Assert.Equal(1, dataSet.Table.Count)
        Save(adapter, dataSet)

        Dim table As DatabaseDataSet.TableDataTable = Reload().Table
        Assert.Equal(1, table.Count)
        Assert.Equal("Second", table.Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub CancelRevertsEveryUnsavedChange()
        Dim adapter As TableTableAdapter = Nothing
        Dim dataSet As DatabaseDataSet = Start(adapter)
        AddRecord(dataSet, "Kept")
        Save(adapter, dataSet)
        dataSet.Table.Rows(0)("Name") = "Changed"
        dataSet.Table.Rows(0).Delete()
        AddRecord(dataSet, "New")
        dataSet.RejectChanges()

        Assert.Equal(1, dataSet.Table.Count)
        Assert.Equal("Kept", dataSet.Table.Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub SearchLoadsTheRecordsWhoseNameOrDescriptionHoldTheText()
        Dim adapter As TableTableAdapter = Nothing
        Dim dataSet As DatabaseDataSet = Start(adapter)
        AddRecord(dataSet, "Sort a list", "Uses LINQ")
        AddRecord(dataSet, "Read a file", "Streams text")
        dataSet.Table.AddTableRow(dataSet.Table.NewTableRow())
        Save(adapter, dataSet)

        adapter.Search(dataSet.Table, "SORT")
        Assert.Equal("Sort a list", dataSet.Table.Rows(0)("Name"))
        Assert.Equal(1, dataSet.Table.Count)
        adapter.Search(dataSet.Table, "stream")
        Assert.Equal("Read a file", dataSet.Table.Rows(0)("Name"))
        Assert.Equal(1, dataSet.Table.Count)
        adapter.Search(dataSet.Table, "nothing like it")
        Assert.Equal(0, dataSet.Table.Count)
        adapter.Search(dataSet.Table, "")
        Assert.Equal(3, dataSet.Table.Count)
    End Sub
End Class

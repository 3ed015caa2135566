' The records' dataset, and the adapter that keeps them in a SQLite file in |DataDirectory|.
Public Class DatabaseDataSet
    Inherits DataSet

    ''' <summary>
    ''' Set only here and added to Tables, so DataSet-wide calls such as HasChanges and
    ''' RejectChanges cover this table's rows.
    ''' </summary>
    Public ReadOnly Property Table As TableDataTable

    Public Sub New()
        Table = New TableDataTable()
        Tables.Add(Table)
    End Sub

    Public Class TableDataTable
        Inherits DataTable

        Public Sub New()
            TableName = "Table"
            ' A new row gets a temporary negative Id until the database numbers it.
            Dim idColumn As DataColumn = Columns.Add("Id", GetType(Long))
            ' With seed -1 and step -1, new rows get Ids -1, -2, -3 and so on, so they stay apart
            ' from the positive Ids that SQLite assigns.
            idColumn.AutoIncrement = True
            idColumn.AutoIncrementSeed = -1
            idColumn.AutoIncrementStep = -1
            ' Fill goes through Load, which clears the table first, so rows never merge by this
            ' key on reload.
            PrimaryKey = {idColumn}
            For Each name As String In {"Name", "Description", "Code", "Notes"}
                Columns.Add(name, GetType(String))
            Next
        End Sub

        ' The rows that the window's view shows: those not marked deleted.
        Public ReadOnly Property Count As Integer
            Get
                ' DefaultView's default filter leaves out Deleted rows, which Rows.Count still
                ' includes until changes are accepted: with two rows and one deleted, Rows.Count
                ' is 2 while this is 1.
                Return DefaultView.Count
            End Get
        End Property

        Public Function NewTableRow() As TableRow
            ' NewRow builds the row through NewRowFromBuilder below, so this cast holds.
            Return CType(NewRow(), TableRow)
        End Function

        Public Sub AddTableRow(ByVal row As TableRow)
            ' The row enters the Added state with its next negative Id, so the next Update inserts
            ' it.
            Rows.Add(row)
        End Sub

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New TableRow(builder)
        End Function

        Protected Overrides Function GetRowType() As System.Type
            Return GetType(TableRow)
        End Function
    End Class

    Public Class TableRow
        Inherits DataRow

        Friend Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub
    End Class
End Class

Namespace DatabaseDataSetTableAdapters
    Public Class TableTableAdapter
        ''' <summary>
        ''' Microsoft.Data.Sqlite replaces |DataDirectory| with the "DataDirectory" value of the
        ''' AppDomain, which the tests set to a new folder for each test.
        ''' </summary>
        Private Const ConnectionString As String = "Data Source=|DataDirectory|CodeSave.db"
        Private Const SelectAll As String = "SELECT Id, Name, Description, Code, Notes FROM [Table]"

        ''' <summary>
        ''' One connection is shared by every command; DbDataAdapter opens it for Fill and Update
        ''' and closes it again when it was closed before.
        ''' </summary>
        Private ReadOnly Connection As New Microsoft.Data.Sqlite.SqliteConnection(ConnectionString)
        Private ReadOnly Adapter As New SqliteDataAdapter()

        Public Sub New()
            ' NewCommand only binds the connection, so it is opened here just to run this
            ' statement; opening also creates the file if it is missing.
            Dim create As Microsoft.Data.Sqlite.SqliteCommand = NewCommand("CREATE TABLE IF NOT EXISTS [Table] (Id INTEGER PRIMARY KEY, Name TEXT, Description TEXT, Code TEXT, Notes TEXT)")
            Connection.Open()
            create.ExecuteNonQuery()
            Connection.Close()
            ' Id is left out, so SQLite numbers the row, while the DataRow keeps its negative Id
            ' until the table is filled again.
            Adapter.InsertCommand = NewCommand("INSERT INTO [Table] (Name, Description, Code, Notes) VALUES (@Name, @Description, @Code, @Notes)", "Name", "Description", "Code", "Notes")
            Adapter.UpdateCommand = NewCommand("UPDATE [Table] SET Name = @Name, Description = @Description, Code = @Code, Notes = @Notes WHERE Id = @Id", "Name", "Description", "Code", "Notes", "Id")
            Adapter.DeleteCommand = NewCommand("DELETE FROM [Table] WHERE Id = @Id", "Id")
        End Sub

        Public Function Fill(ByVal dataTable As Global.CodeSave.DatabaseDataSet.TableDataTable) As Integer
            Return Load(dataTable, NewCommand(SelectAll))
        End Function

        ' Loads the records whose Name or Description holds the text, ignoring case; an empty text
        ' loads them all.
        Public Function Search(ByVal dataTable As Global.CodeSave.DatabaseDataSet.TableDataTable, ByVal text As String) As Integer
            ' @Text = '' lets an empty text match every row; instr on lowered values finds the
            ' text anywhere, ignoring case; a row whose Name and Description are both NULL matches
            ' only the empty text.
            Dim command As Microsoft.Data.Sqlite.SqliteCommand = NewCommand(SelectAll & " WHERE @Text = '' OR instr(lower(Name), lower(@Text)) > 0 OR instr(lower(Description), lower(@Text)) > 0")
            command.Parameters.AddWithValue("@Text", text)
            Return Load(dataTable, command)
        End Function

        Public Function Update(ByVal dataSet As Global.CodeSave.DatabaseDataSet) As Integer
            ' Runs the insert, update or delete command for each changed row by its state, then
            ' accepts the changes; returns the number of rows saved.
            Return Adapter.Update(dataSet.Table)
        End Function

        Private Function Load(ByVal dataTable As Global.CodeSave.DatabaseDataSet.TableDataTable, ByVal command As Microsoft.Data.Sqlite.SqliteCommand) As Integer
            ' Clearing first keeps rows from an earlier load that a search leaves out from
            ' staying; it also drops any unsaved changes.
            dataTable.Clear()
            ' The select command is swapped on each load, so Fill and Search share one adapter.
            Adapter.SelectCommand = command
            Return Adapter.Fill(dataTable)
        End Function

        ' A command on this adapter's connection, with a text parameter for each named column.
        Private Function NewCommand(ByVal sql As String, ByVal ParamArray columns() As String) As Microsoft.Data.Sqlite.SqliteCommand
            Dim command As New Microsoft.Data.Sqlite.SqliteCommand(sql, Connection)
            For Each column As String In columns
                ' SourceColumn makes Update take each parameter's value from that column of the
                ' row being saved.
                command.Parameters.Add("@" & column, Microsoft.Data.Sqlite.SqliteType.Text).SourceColumn = column
            Next
            Return command
        End Function

        ' Microsoft.Data.Sqlite has no data adapter; DbDataAdapter does the work with its commands.
        Private Class SqliteDataAdapter
            Inherits System.Data.Common.DbDataAdapter
        End Class
    End Class
End Namespace

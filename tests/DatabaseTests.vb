Imports System.IO
Imports Xunit

Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test gets its own random
    ''' file, made by the constructor and deleted by Dispose.
    ''' </summary>
    Private ReadOnly file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".accdb")
    Private ReadOnly server As New Application

    Public Sub New()
        ' Execute, GetDataSet and the DataTable methods below work on the database named here,
        ' while CreateAccessDataBase and GetDBSchema are given the file name as an argument.
        server.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & file
        ' A Database element with no Table children only makes the database; the Pipes table comes
        ' from the SQL below.
        server.CreateAccessDataBase(<Database DatabaseName=<%= file %> ClearDatabase="true"/>.ToString)
        server.Execute("CREATE TABLE Pipes (Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT, Name TEXT, Internal_Diameter DOUBLE)")
        ' AUTOINCREMENT gives these rows Id 1 and 2, which the expected strings such as "1 Steel
        ' 12.5" rely on.
        server.Execute("INSERT INTO Pipes (Name, Internal_Diameter) VALUES ('Steel', 12.5), ('Copper', 8)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is told to quit before its database file is deleted.
        server.Quit()
        IO.File.Delete(file)
    End Sub

    ' the DataSet that a client reads from GetDataSet's file, with its rows as they are in the database
    Private Function Read(query As String) As DataSet
        Dim ds As New DataSet
        ' GetDataSet's result is passed to ReadXml(String), which reads it as a file path.
        ds.ReadXml(server.GetDataSet(query))
        ' ReadXml loads rows as Added; AcceptChanges makes them Unchanged, so later edits show up
        ' as Modified, Deleted or Added rather than every row counting as new.
        ds.AcceptChanges()
        Return ds
    End Function

    Private Function Rows() As String()
        ' Each row becomes its values joined by spaces, for example Id 1, "Steel" and 12.5 give "1
        ' Steel 12.5", and a Double 8 prints as "8".
        Return Read("SELECT * FROM Pipes ORDER BY Id").Tables(0).Rows.Cast(Of DataRow).
            Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub CreateAccessDataBaseMakesOrAddsTablesThatGetDBSchemaLists()
        ' ClearDatabase="true" starts over: the expected schema shows Pipes with only Name and
        ' Internal_Diameter, so the constructor's Pipes with Id is gone.
        server.CreateAccessDataBase(
            <Database DatabaseName=<%= file %> ClearDatabase="true">
                <Table Name="Pipes"><Name Type="Text" Length="50"/><Internal_Diameter Type="Double" Length="8"/></Table>
            </Database>.ToString)
        ' ClearDatabase="false" keeps Pipes and adds Sizes beside it.
        server.CreateAccessDataBase(
            <Database DatabaseName=<%= file %> ClearDatabase="false">
                <Table Name="Sizes"><Wall_Thickness Type="Long" Length="2"/><Count Type="Integer" Length="4"/></Table>
            </Database>.ToString)

        ' The schema XML holds Table elements with a Name attribute, each with Column children
        ' named in table order.
        Dim schema As XElement = XElement.Parse(server.GetDBSchema(file))
        Assert.Equal({"Pipes: Name Internal_Diameter", "Sizes: Wall_Thickness Count"},
                     schema.Elements("Table").Select(Function(t) t.@Name & ": " & String.Join(" ", t.Elements("Column").Select(Function(c) c.@Name))))
        ' a Long column takes values beyond 16 bits
        Assert.True(server.Execute("INSERT INTO Sizes (Wall_Thickness) VALUES (100000)"))
    End Sub

    <Fact>
    Public Sub ExecuteTellsWhetherItTouchedRows()
        Assert.True(server.Execute("UPDATE Pipes SET Name = 'Iron' WHERE Id = 1"))
        ' No row has Id 99, so Execute gives False, and the rows asserted next show "Lead" was
        ' never written.
        Assert.False(server.Execute("UPDATE Pipes SET Name = 'Lead' WHERE Id = 99"))
        Assert.Equal({"1 Iron 12.5", "2 Copper 8"}, Rows())
    End Sub

    <Fact>
    Public Sub GetDataSetWritesTheRowsWithTheirKey()
        Dim table As DataTable = Read("SELECT * FROM Pipes ORDER BY Id").Tables(0)
        ' The key and its AutoIncrement flag travel in GetDataSet's XML; the write-back tests
        ' below need them to find the rows.
        Assert.Equal("Id", table.PrimaryKey.Single().ColumnName)
        Assert.True(table.PrimaryKey.Single().AutoIncrement)
        Assert.Equal({"1 Steel 12.5", "2 Copper 8"}, Rows())
    End Sub

    <Fact>
    Public Sub UpdateDatabaseByDataTableWritesAddedChangedAndDeletedRows()
        Dim table As DataTable = Read("SELECT * FROM Pipes ORDER BY Id").Tables(0)
        table.Rows(0)("Internal_Diameter") = 13.5
        table.Rows(1).Delete()
        ' The -1 is not kept: the expected "3 Brass 10" shows the database gives the new row the
        ' next Id, 3, while row 2 is deleted and row 1 updated.
        table.Rows.Add(-1, "Brass", 10)

        server.UpdateDatabaseByDataTable(table, "Pipes")
        Assert.Equal({"1 Steel 13.5", "3 Brass 10"}, Rows())
    End Sub

    <Fact>
    Public Sub ModifyByDataTableWritesEveryRowAndRenamesExcelCaptions()
        ' The copy's rows are all made Unchanged below, yet the change to Copper still reaches the
        ' database, so ModifyByDataTable writes rows whatever their state.
        Dim table As DataTable = Read("SELECT * FROM Pipes ORDER BY Id").Tables(0).Copy()
        ' A caption with a space, a line break and a unit, as in a spreadsheet header; the assert
        ' shows its value lands in Internal_Diameter.
        table.Columns("Internal_Diameter").ColumnName = "Internal diameter" & vbCrLf & "(mm)"
        table.Rows(1)(2) = 9.5
        table.AcceptChanges()

        server.ModifyByDataTable(table, "Pipes")
        Assert.Equal({"1 Steel 12.5", "2 Copper 9.5"}, Rows())
    End Sub

    <Fact>
    Public Sub DeleteByDataTableDeletesTheDeletedRows()
        Dim table As DataTable = Read("SELECT * FROM Pipes ORDER BY Id").Tables(0).Copy()
        ' Copy keeps the row's Deleted state, so only Id 1 is removed.
        table.Rows(0).Delete()

        server.DeleteByDataTable(table, "Pipes")
        Assert.Equal({"2 Copper 8"}, Rows())
    End Sub

    <Fact>
    Public Sub InsertByDataTableWritesTheNewIdentityIntoTheOriginalDataSet()
        Dim ds As DataSet = Read("SELECT * FROM Pipes ORDER BY Id")
        Dim row As DataRow = ds.Tables(0).Rows.Add(-1, "Brass", 10)

        ' GetChanges gives a separate table holding only the new row; the DataSet and table index
        ' 0 let the server write the new Id, a Long 3, back into the original row.
        server.InsertByDataTable(ds.Tables(0).GetChanges(DataRowState.Added), "Pipes", ds, 0)
        Assert.Equal(3L, row("Id"))
        Assert.Equal({"1 Steel 12.5", "2 Copper 8", "3 Brass 10"}, Rows())
    End Sub

    <Fact>
    Public Sub WritingATableWithoutPrimaryKeyIsRefused()
        ' Selecting only Name leaves the table without the Id column and so without a primary key.
        Dim table As DataTable = Read("SELECT Name FROM Pipes").Tables(0)
        Dim message As String = "Specify the primary keys of the table 'Pipes'!"
        ' Assert.Throws checks the exact type, so each method throws a plain Exception, not a
        ' subclass, with the table's name in the message.
        Assert.Equal(message, Assert.Throws(Of Exception)(Sub() server.UpdateDatabaseByDataTable(table, "Pipes")).Message)
        Assert.Equal(message, Assert.Throws(Of Exception)(Sub() server.ModifyByDataTable(table.Copy(), "Pipes")).Message)
        Assert.Equal(message, Assert.Throws(Of Exception)(Sub() server.DeleteByDataTable(table.Copy(), "Pipes")).Message)
    End Sub

    <Fact>
    Public Sub AFailingStatementGivesSQLRuntimeExceptionWithTheStatement()
        ' Function is used so that Assert.Throws takes the overload for calls that return a value;
        ' SQLRuntimeException puts the failed statement into its message.
        Assert.Contains("DELETE FROM Nowhere", Assert.Throws(Of SQLRuntimeException)(Function() server.Execute("DELETE FROM Nowhere")).Message)
        Assert.Contains("SELECT * FROM Nowhere", Assert.Throws(Of SQLRuntimeException)(Function() server.GetDataSet("SELECT * FROM Nowhere")).Message)
    End Sub

End Class

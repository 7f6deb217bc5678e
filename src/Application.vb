Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports ADOX

''' <summary>
''' Main server class.
''' </summary>
''' <remarks>
''' This library has the responsibility of executing db-commands.
''' <para>
''' The operations are done where possible using <seealso cref="DataTable"/> and
''' <seealso cref="IDbDataAdapter"/> objects.
''' </para>
''' </remarks>
<ComClass(Application.ClassId, Application.InterfaceId, Application.EventsId)>
<ComVisible(True)>
Public Class Application
    Inherits ReferenceCountedObject
    Implements IDisposable

    ''' <summary>
    ''' The three GUID constants are passed to the ComClass attribute to fix the COM class,
    ''' interface and events identities; COM clients and the registry refer to these values, so
    ''' changing any one of them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "ED34D022-ABB4-43C0-93A6-BF05F46DCA64"
    Public Const InterfaceId As String = "9A2C9C77-1003-4C42-93DF-180B6F5E86EB"
    Public Const EventsId As String = "E4733824-477D-4D60-A6ED-3D8FB752F81E"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and delegates to COMHelper to register the
    ''' class as a local server; any failure is written to the console and rethrown so the
    ''' registration run reports it.
    ''' </summary>
    <ComRegisterFunction>
    <EditorBrowsable(EditorBrowsableState.Never)>
    Public Shared Sub Register(t As Type)
        Try
            COMHelper.RegasmRegisterLocalServer(t)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of Register, run when the assembly is unregistered; errors are printed and
    ''' rethrown in the same way.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)>
    <ComUnregisterFunction>
    Public Shared Sub Unregister(t As Type)
        Try
            COMHelper.RegasmUnregisterLocalServer(t)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Throw ex
        End Try
    End Sub
#End Region

#Region "Constructor/Destructor"

    ''' <summary>
    ''' The connection string starts empty, so ConnectionString must be assigned before any data
    ''' method is called, otherwise opening the OLE DB connection fails.
    ''' </summary>
    Public Sub New()
        mConnectionString = String.Empty
    End Sub

    ''' <summary>
    ''' Marks the instance disposed on every call; with disposing True the only cleanup performed is
    ''' a forced garbage collection.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not isDisposed Then
            If disposing Then
                GC.Collect()
            End If
        End If
        isDisposed = True
    End Sub

    ''' <summary>
    ''' Hidden from COM, so COM clients release the instance through Quit, which runs the same
    ''' Dispose(True) path.
    ''' </summary>
    <ComVisible(False)>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    <ComVisible(True)>
    Public Sub Quit()
        Dispose(True)
    End Sub
#End Region

#Region "Methods and Properties"

    Private mConnectionString As String
    Private mQuery As String

    ''' <summary>
    ''' Every data method reads this value at call time to build a fresh OLE DB connection, so a
    ''' change takes effect on the next call only.
    ''' </summary>
    <ComVisible(True)>
    Public Property ConnectionString() As String
        Get
            Return mConnectionString
        End Get
        Set(ByVal value As String)
            mConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the query through a data adapter and returns the path of a temporary XML file holding
    ''' both schema and data rather than the DataSet itself; the caller must read and delete that
    ''' file. Because the schema is written, a table read back keeps the primary key loaded by
    ''' AddWithKey, which UpdateDatabaseByDataTable, ModifyByDataTable and DeleteByDataTable
    ''' require.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetDataSet(query As String) As String

        Dim ds As DataSet = New DataSet

        Dim connection As IDbConnection = CreateConnection(mConnectionString)
        Dim adapter As IDbDataAdapter = CreateDataAdapter(query, connection)

        ' AddWithKey makes Fill load key information as well, so each filled table gets its
        ' PrimaryKey set from the database.
        adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
        ' The connection is opened before the Try, so a failure to open propagates as the raw
        ' provider exception rather than as SQLRuntimeException.
        connection.Open()

        Try
            adapter.Fill(ds)
        Catch ex As Exception
            ' Wraps any fill failure together with the query text so the caller can see which
            ' statement failed.
            Throw New SQLRuntimeException(ex, query)
        Finally
            connection.Close()
        End Try

        ' Path.GetRandomFileName gives a name unlikely to collide, so concurrent calls write
        ' separate files in the temp folder, each prefixed with Access32Data_.
        Dim filename As String = Path.GetTempPath() & "Access32Data_" & Path.GetRandomFileName
        ds.WriteXml(filename, XmlWriteMode.WriteSchema)
        Return filename

    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows and reports whether it touched anything: CBool of the
    ''' affected-row count gives False for 0 and True for any other count, e.g. 3 updated rows gives
    ''' True.
    ''' </summary>
    <ComVisible(True)>
    Public Function [Execute](execCommand As String) As Boolean

        Dim result As Boolean = False

        Dim connection As IDbConnection = CreateConnection(mConnectionString)
        Dim command As IDbCommand = CreateCommand(execCommand, connection)
        connection.Open()
        Try
            result = CBool(command.ExecuteNonQuery())
        Catch ex As Exception
            Throw New SQLRuntimeException(ex, execCommand)
        Finally
            connection.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Writes every pending change in the table's DataSet back to tableName in one transaction,
    ''' generating UPDATE, DELETE and INSERT statements from the table's columns and primary key.
    ''' The table must belong to a DataSet, and because Update(DataSet) looks for the source table
    ''' named "Table", it must be held there under that name; a table without a primary key makes
    ''' the method throw before any connection is opened.
    ''' </summary>
    <ComVisible(True)>
    Public Sub UpdateDatabaseByDataTable(table As DataTable, tableName As String)

        Dim connection As IDbConnection = CreateConnection(mConnectionString)
        Dim adapter As IDbDataAdapter = CreateDataAdapter()
        Dim primaryKeys As DataColumn() = table.PrimaryKey
        Dim updateCommand As IDbCommand = CreateCommand()
        Dim deleteCommand As IDbCommand = CreateCommand()
        Dim insertCommand As IDbCommand = CreateCommand()

        ' CommandText Building: 
        ' these strings are only the base part for the statements query,
        ' that will be concateneted and or integered during the process.

        ' statement: UPDATE [$TableName] SET $column1 = @column1, $column2 = @column2 WHERE column1 = @column1 AND ...
        Dim updateColumnsText As StringBuilder = New StringBuilder
        Dim updateWhereText As StringBuilder

        ' A column is left out only when it is both a primary-key column and auto-incrementing,
        ' since the database assigns that value. OLE DB binds parameters by position, not by the
        ' @names in the text, so parameters are added in the same order as the placeholders
        ' appear.
        For Each column As DataColumn In table.Columns
            ' filter the autoincrementing columns
            If Array.IndexOf(primaryKeys, column) < 0 Or column.AutoIncrement = False Then
                updateColumnsText.Append("[" & column.ColumnName & "]=@" & column.ColumnName & ",")
                updateCommand.Parameters.Add(CreateParameter("@" & column.ColumnName, column.DataType, -1, column.ColumnName))
            End If
        Next

        ' add the primary keys...
        updateWhereText = New StringBuilder
        ' "WHERE 1= 1" lets each key condition be appended uniformly with " AND ". Example: with
        ' columns Id (auto-increment key), Name and Qty the UPDATE becomes SET
        ' [Name]=@Name,[Qty]=@Qty WHERE 1= 1 AND [Id]=@Id, with parameters Name, Qty, Id in that
        ' order.
        updateWhereText.Append(" WHERE 1= 1")

        If primaryKeys IsNot Nothing AndAlso primaryKeys.Length > 0 Then
            For Each key As DataColumn In primaryKeys
                updateWhereText.Append(" AND [" & key.ColumnName & "]=@" & key.ColumnName)
                updateCommand.Parameters.Add(CreateParameter("@" & key.ColumnName, key.DataType, -1, key.ColumnName))
                ' The same key parameters feed the DELETE command, whose only placeholders are
                ' those in the WHERE clause.
                deleteCommand.Parameters.Add(CreateParameter("@" & key.ColumnName, key.DataType, -1, key.ColumnName))
            Next
        Else
            ' Without a primary key no row could be targeted, so the table is refused; the message
            ' is a resource string followed by the table name.
            Throw New Exception(My.Resources.Specify_Primary_Keys & " '" & tableName & "'!")
        End If

        ' append eventually the primary key to the columns...
        updateCommand.CommandText = "UPDATE [" & tableName & "] SET " & updateColumnsText.ToString.TrimEnd(CChar(",")) & updateWhereText.ToString.TrimEnd(CChar(","))
        updateCommand.Connection = connection
        adapter.UpdateCommand = updateCommand

        ' statement: DELETE FROM [$TableName] WHERE column1 = @column1 AND ...
        deleteCommand.CommandText = "DELETE FROM [" & tableName & "] " & updateWhereText.ToString.TrimEnd(CChar(","))
        deleteCommand.Connection = connection
        adapter.DeleteCommand = deleteCommand

        ' statement: INSERT INTO [$TableName]( $Column1, $Column2 ) VALUES(@Column1, @Column2)
        Dim insertColumnsText As StringBuilder = New StringBuilder
        Dim insertValuesText As StringBuilder = New StringBuilder

        For Each column As DataColumn In table.Columns
            ' filter the autoincrementing columns
            If Array.IndexOf(primaryKeys, column) < 0 Or column.AutoIncrement = False Then
                insertColumnsText.Append("[" & column.ColumnName & "],")
                insertValuesText.Append("@" & column.ColumnName & ",")
                insertCommand.Parameters.Add(CreateParameter("@" & column.ColumnName, column.DataType, -1, column.ColumnName))
            End If
        Next

        insertCommand.CommandText = "INSERT INTO [" & tableName & "]( " & insertColumnsText.ToString.TrimEnd(CChar(",")) & ") VALUES(" & insertValuesText.ToString.TrimEnd(CChar(",")) & ")"
        insertCommand.Connection = connection
        adapter.InsertCommand = insertCommand

        ' execute the operation
        connection.Open()
        ' All three commands share one transaction, so either every row change is committed or, on
        ' the first failure, all are rolled back.
        Dim transaction As IDbTransaction = connection.BeginTransaction

        adapter.UpdateCommand.Transaction = transaction
        adapter.DeleteCommand.Transaction = transaction
        adapter.InsertCommand.Transaction = transaction

        Try
            ' The adapter picks the command per row state: Added rows use the INSERT, Modified
            ' rows the UPDATE and Deleted rows the DELETE.
            adapter.Update(table.DataSet)
            transaction.Commit()
        Catch ex As Exception
            transaction.Rollback()
            ' The wrapped exception carries no query text because several generated statements may
            ' have run.
            Throw New SQLRuntimeException(ex, "")
        Finally
            transaction.Dispose()
            connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Forces every row of the table to be written as an UPDATE keyed by the primary key, whatever
    ''' its current state; the key values are both written in SET and used in WHERE to find the row.
    ''' </summary>
    <ComVisible(True)>
    Public Sub ModifyByDataTable(table As DataTable, tableName As String)

        ' this function should not be used to modify the primary key,
        ' the scope is to modify data values but keep the same primary key.

        table.AcceptChanges()

        ' AcceptChanges first turned every row Unchanged and dropped deleted rows, which
        ' SetModified requires; marking all rows Modified then makes Update issue one UPDATE per
        ' row.
        For Each row As DataRow In table.Rows
            row.SetModified()
        Next

        Dim connection As IDbConnection = CreateConnection(mConnectionString)
        Dim adapter As IDbDataAdapter = CreateDataAdapter()
        Dim primaryKeys As DataColumn() = table.PrimaryKey
        Dim updateCommand As IDbCommand = CreateCommand()

        ' CommandText Building: 
        ' these strings are only the base part for the statements query,
        ' that will be concateneted and or integered during the process.

        ' statement: UPDATE [$TableName] SET $column1 = @column1, $column2 = @column2 WHERE column1 = @column1 AND ...
        Dim updateColumnsText As StringBuilder = New StringBuilder

        ' The rename below alters the caller's table too, so after the call its columns carry the
        ' database names.
        For Each column As DataColumn In table.Columns

            ' filter the autoincrementing columns
            If Array.IndexOf(primaryKeys, column) < 0 Or column.AutoIncrement = False Then
                ' There is a problem when the data sheet is imported from Excel
                ' In the Excel table the column captions contain decimal points (mm or inch)
                ' OLEDB doesn't accept these kind of columns because of the point. It interprets as a property granularity
                ' For this reason the columns must be re-named

                If column.ColumnName = My.Resources.Caption_Internal_Diameter & vbCrLf & "(mm)" Or
                    column.ColumnName = My.Resources.Caption_Internal_Diameter & vbCrLf & "(inch)" Then
                    ' The new name is used both in the SQL text and as the parameter's source
                    ' column, e.g. the diameter caption followed by a line break and "(mm)"
                    ' becomes Internal_Diameter, matching the database column.
                    column.ColumnName = "Internal_Diameter"
                ElseIf column.ColumnName = My.Resources.Caption_Wall_Thickness & vbCrLf & "(mm)" Or
                    column.ColumnName = My.Resources.Caption_Wall_Thickness & vbCrLf & "(inch)" Then
                    column.ColumnName = "Wall_Thickness"
                End If

                updateColumnsText.Append("[" & column.ColumnName & "]=@" & column.ColumnName & ",")
                updateCommand.Parameters.Add(CreateParameter("@" & column.ColumnName, column.DataType, -1, column.ColumnName))
            End If
        Next

        ' add the primary keys...
        Dim updateWhereText As StringBuilder = New StringBuilder
        ' As in UpdateDatabaseByDataTable, SET parameters come first and key parameters last,
        ' matching the placeholder order that OLE DB binds by position.
        updateWhereText.Append(" WHERE 1= 1")

        ' the primary key must be present
        If primaryKeys IsNot Nothing AndAlso primaryKeys.Length > 0 Then
            For Each key As DataColumn In primaryKeys
                updateWhereText.Append(" AND [" & key.ColumnName & "]=@" & key.ColumnName)
                updateCommand.Parameters.Add(CreateParameter("@" & key.ColumnName, key.DataType, -1, key.ColumnName))
            Next
        Else
            Throw New Exception(My.Resources.Specify_Primary_Keys & " '" & tableName & "'!")
        End If

        ' append eventually the primary key to the columns...
        updateCommand.CommandText = "UPDATE [" & tableName & "] SET " & updateColumnsText.ToString.TrimEnd(CChar(",")) & updateWhereText.ToString.TrimEnd(CChar(","))
        updateCommand.Connection = connection
        adapter.UpdateCommand = updateCommand

        Dim ds As DataSet = New DataSet
        ' Renamed to "Table" because Update(DataSet) looks for the table under that default source
        ' name; adding it to a new DataSet requires that it not already belong to another DataSet,
        ' or Add throws.
        table.TableName = "Table"
        ds.Tables.Add(table)

        ' execute the operation
        connection.Open()

        Dim transaction As IDbTransaction = connection.BeginTransaction

        adapter.UpdateCommand.Transaction = transaction

        Try
            adapter.Update(ds)
            transaction.Commit()
        Catch ex As Exception
            transaction.Rollback()
            Throw New SQLRuntimeException(ex, "")
        Finally
            transaction.Dispose()
            connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes from tableName the rows of the table marked Deleted, one DELETE per row keyed by the
    ''' primary key, inside a transaction. Only a delete command is set, so Added or Modified rows
    ''' make Update fail and everything is rolled back.
    ''' </summary>
    <ComVisible(True)>
    Public Sub DeleteByDataTable(table As DataTable, tableName As String)

        Dim connection As IDbConnection = CreateConnection(mConnectionString)
        Dim adapter As IDbDataAdapter = CreateDataAdapter()
        Dim primaryKeys As DataColumn() = table.PrimaryKey
        Dim deleteCommand As IDbCommand = CreateCommand()
        ' statement: DELETE FROM [$TableName] WHERE column1 = @column1 AND ...
        Dim whereText As StringBuilder = New StringBuilder
        whereText.Append(" WHERE 1= 1")

        If primaryKeys IsNot Nothing AndAlso primaryKeys.Length > 0 Then
            For Each key As DataColumn In primaryKeys
                whereText.Append(" AND [" & key.ColumnName & "]=@" & key.ColumnName)
                deleteCommand.Parameters.Add(CreateParameter("@" & key.ColumnName, key.DataType, -1, key.ColumnName))
            Next
        Else
            Throw New Exception(My.Resources.Specify_Primary_Keys & " '" & tableName & "'!")
        End If

        ' append eventually the primary key to the columns...
        deleteCommand.CommandText = "DELETE FROM [" & tableName & "] " & whereText.ToString.TrimEnd(CChar(","))
        deleteCommand.Connection = connection
        adapter.DeleteCommand = deleteCommand

        Dim ds As DataSet = New DataSet
        ' Same "Table" naming and single-DataSet rule as in ModifyByDataTable.
        table.TableName = "Table"
        ds.Tables.Add(table)

        ' execute the operation
        connection.Open()

        Dim transaction As IDbTransaction = connection.BeginTransaction

        adapter.DeleteCommand.Transaction = transaction

        Try
            adapter.Update(ds)
            transaction.Commit()
        Catch ex As Exception
            transaction.Rollback()
            Throw New SQLRuntimeException(ex, "")
        Finally
            transaction.Dispose()
            connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Inserts the table's Added rows into tableName and copies each new identity value back into
    ''' the matching row of origset.Tables(tableIndex). The table carries that lookup context in its
    ''' ExtendedProperties, which HandleRowUpdated reads after each insert; those keys must not
    ''' already exist, since Add throws on an existing key.
    ''' </summary>
    <ComVisible(True)>
    Public Sub InsertByDataTable(ByRef table As DataTable, tableName As String, ByRef origset As DataSet, tableIndex As Integer)

        Dim connection As IDbConnection = CreateConnection(mConnectionString)
        Dim adapter As IDbDataAdapter = CreateDataAdapter()
        Dim primaryKeys As DataColumn() = table.PrimaryKey
        Dim insertCommand As IDbCommand = CreateCommand()
        Dim insertColumnsText As StringBuilder = New StringBuilder
        Dim insertValuesText As StringBuilder = New StringBuilder

        For Each column As DataColumn In table.Columns
            'check backward compatibility
            If column.ColumnName = My.Resources.Caption_Internal_Diameter & vbCrLf & "(mm)" Or
                column.ColumnName = My.Resources.Caption_Internal_Diameter & vbCrLf & "(inch)" Then
                ' Renaming here, before the column text is built, makes both the SQL and the
                ' parameter source columns use the database name.
                column.ColumnName = "Internal_Diameter"
            ElseIf column.ColumnName = My.Resources.Caption_Wall_Thickness & vbCrLf & "(mm)" Or
                column.ColumnName = My.Resources.Caption_Wall_Thickness & vbCrLf & "(inch)" Then
                column.ColumnName = "Wall_Thickness"
            End If

            ' filter the columns created dinamically by SA
            If column.ExtendedProperties.Count = 0 Or
                CBool(column.ExtendedProperties("IsInColumnList")) = True Then
                ' filter the autoincrementing columns
                If column.AutoIncrement Then
                    ' Reached only for columns with no extended properties or with IsInColumnList
                    ' true; a column that has other properties but no IsInColumnList entry is
                    ' excluded, since CBool of Nothing is False. Only the first auto-increment
                    ' column is recorded, and HandleRowUpdated later writes the identity into it.
                    If Not table.ExtendedProperties.ContainsKey("AutoIncrementColumnName") Then
                        table.ExtendedProperties.Add("AutoIncrementColumnName", column.ColumnName)
                    End If
                End If
                If Array.IndexOf(primaryKeys, column) < 0 Or column.AutoIncrement = False Then
                    insertColumnsText.Append("[" & column.ColumnName & "],")
                    ' Plain ? placeholders are bound by position, so the parameter list must
                    ' follow the column order; spaces are removed from the parameter name only,
                    ' while the source column keeps the real name.
                    insertValuesText.Append("?,")
                    insertCommand.Parameters.Add(CreateParameter("@" & column.ColumnName.Replace(" ", ""), column.DataType, -1, column.ColumnName))
                End If
            End If
        Next

        insertCommand.CommandText = "INSERT INTO [" & tableName & "]( " & insertColumnsText.ToString.TrimEnd(CChar(",")) & ") VALUES(" & insertValuesText.ToString.TrimEnd(CChar(",")) & ")"
        insertCommand.Connection = connection
        adapter.InsertCommand = insertCommand

        table.ExtendedProperties.Add("OriginalDataSet", origset)
        table.ExtendedProperties.Add("TableIndexInDataset", tableIndex)
        Dim ds As DataSet = New DataSet
        table.TableName = "Table"
        ds.Tables.Add(table)

        ' execute the operation
        connection.Open()

        Dim transaction As IDbTransaction = connection.BeginTransaction

        adapter.InsertCommand.Transaction = transaction
        ' The handler is attached to this adapter only; the cast relies on CreateDataAdapter
        ' returning an OleDbDataAdapter.
        AddHandler CType(adapter, OleDbDataAdapter).RowUpdated, AddressOf HandleRowUpdated

        Try
            ' The identity query lives in a field because HandleRowUpdated runs it; sharing the
            ' connection and transaction means SELECT @@IDENTITY returns the value generated by
            ' the insert just executed. It must be set before Update, which raises RowUpdated.
            mIdentityCommand = CreateCommand()
            mIdentityCommand.Connection = connection
            mIdentityCommand.CommandText = "SELECT @@IDENTITY"
            mIdentityCommand.Transaction = transaction

            adapter.Update(ds)
            transaction.Commit()
        Catch ex As Exception
            transaction.Rollback()
            Throw New SQLRuntimeException(ex, "")
        Finally
            transaction.Dispose()
            connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Creates a new database with empty tables
    ''' </summary>
    ''' <param name="DSElemString">XElement Object in string format containing the database
    ''' struture</param>
    <ComVisible(True)>
    Public Sub CreateAccessDataBase(DSElemString As String)

        ' Expects a root element with DatabaseName and ClearDatabase attributes, one child per
        ' table with a Name attribute, and one grandchild per column whose element name is the
        ' column name and whose Type and Length attributes describe it; a missing attribute throws
        ' a NullReferenceException and a non-numeric Length makes CInt throw.
        Dim DSElement As XElement = XElement.Parse(DSElemString)
        Dim CAT As ADOX.Catalog = Nothing
        CAT = GetExportCatalog(DSElement)

        For Each lvElement As XElement In DSElement.Elements
            Dim tbl As ADOX.Table
            tbl = New ADOX.Table
            tbl.ParentCatalog = CAT
            tbl.Name = lvElement.Attribute("Name").Value

            For Each xel As XElement In lvElement.Elements
                Dim colName = xel.Name.ToString
                Dim colType = xel.Attribute("Type").Value
                Dim size = xel.Attribute("Length").Value

                ' Type values other than the five listed are skipped without error, so that column
                ' is not created. Long and Integer both become a 4-byte integer column, Boolean a
                ' variable-length wide-character text column, and every column is nullable.
                Select Case colType
                    Case "Text"
                        tbl.Columns.Append(colName, ADOX.DataTypeEnum.adLongVarWChar, CInt(size))
                        tbl.Columns(colName).Attributes = ADOX.ColumnAttributesEnum.adColNullable
                    Case "Double"
                        tbl.Columns.Append(colName, ADOX.DataTypeEnum.adDouble, CInt(size))
                        tbl.Columns(colName).Attributes = ADOX.ColumnAttributesEnum.adColNullable
                    Case "Boolean"
                        tbl.Columns.Append(colName, ADOX.DataTypeEnum.adVarWChar, CInt(size))
                        tbl.Columns(colName).Attributes = ADOX.ColumnAttributesEnum.adColNullable
                    Case "Long"
                        tbl.Columns.Append(colName, ADOX.DataTypeEnum.adInteger, CInt(size))
                        tbl.Columns(colName).Attributes = ADOX.ColumnAttributesEnum.adColNullable
                    Case "Integer"
                        tbl.Columns.Append(colName, ADOX.DataTypeEnum.adInteger, CInt(size))
                        tbl.Columns(colName).Attributes = ADOX.ColumnAttributesEnum.adColNullable

                End Select

            Next

            ' Appending the table to the catalog creates it in the database at this point.
            CAT.Tables.Append(tbl)

        Next

        ' Closing the catalog's connection releases the database file; if any step above throws,
        ' this line is not reached.
        CAT.ActiveConnection.Close()

    End Sub

    ''' <summary>
    ''' Gets the database schema
    ''' </summary>
    ''' <param name="strDataBaseFile">String containing the
    ''' DataBaseFile Name </param>
    ''' <returns>String containing the XElement object describing the database
    ''' schema</returns>
    <ComVisible(True)>
    Public Function GetDBSchema(strDataBaseFile As String) As String

        ' Emits a DBSchema element with a DatabaseName attribute and one Table element per user
        ' table listing Column elements by Name only; this shape differs from the input
        ' CreateAccessDataBase expects, which needs Type and Length per column.
        Dim importCatalog = GetImportCatalog(strDataBaseFile)
        Dim DSElement As XElement = New XElement("DBSchema",
                                                 New XAttribute("DatabaseName",
                                                                strDataBaseFile))
        For Each t As ADOX.Table In importCatalog.Tables
            Dim tableElement As XElement = Nothing
            Dim colElement As XElement = Nothing

            ' ADOX reports user tables with the type "TABLE"; the case-insensitive compare skips
            ' views and system tables, which leave tableElement as Nothing and are not added.
            If String.Compare(t.Type, "table", True) = 0 Then

                tableElement = New XElement("Table",
                                            New XAttribute("Name",
                                                           t.Name),
                                            New XAttribute("Type", "UserTable"))

                For Each c As ADOX.Column In t.Columns
                    colElement = New XElement("Column",
                                              New XAttribute("Name",
                                                             c.Name))
                    tableElement.Add(colElement)
                Next

            End If

            If tableElement IsNot Nothing Then DSElement.Add(tableElement)

        Next

        importCatalog.ActiveConnection.Close()

        Return DSElement.ToString

    End Function

    ''' <summary>
    ''' Set by InsertByDataTable for the duration of its update and executed from HandleRowUpdated;
    ''' the field ties the two together, so only one InsertByDataTable call per instance may be in
    ''' progress at a time.
    ''' </summary>
    Private mIdentityCommand As IDbCommand

    Private isDisposed As Boolean = False

#End Region

#Region "Factory"

    Private Function CreateConnection() As IDbConnection

        Return New OleDbConnection()

    End Function

    ''' <summary>
    ''' An OleDbException raised while building the connection is rethrown as a plain Exception
    ''' carrying only its message.
    ''' </summary>
    Private Function CreateConnection(connectionString As String) As IDbConnection

        Dim connection As IDbConnection = Nothing

        Try
            connection = New OleDbConnection(connectionString)
        Catch ex As OleDbException
            If connection IsNot Nothing Then connection.Dispose()
            Throw New Exception(ex.Message)
        End Try

        Return connection

    End Function

    ''' <summary>
    ''' Builds an OLE DB adapter whose select command uses the given text and connection; the
    ''' connection must be an OleDbConnection or the cast throws.
    ''' </summary>
    Private Function CreateDataAdapter(selectCommandText As String, selectConnection As IDbConnection) As IDbDataAdapter

        Dim adapter As IDbDataAdapter = Nothing

        Try
            adapter = New OleDbDataAdapter(selectCommandText, CType(selectConnection, OleDbConnection))
        Catch ex As OleDbException
            Throw New Exception(ex.Message)
        End Try

        Return adapter

    End Function

    Private Function CreateDataAdapter(selectConnection As IDbConnection) As IDbDataAdapter

        Return New OleDbDataAdapter()

    End Function

    Private Function CreateDataAdapter() As IDbDataAdapter

        Return New OleDbDataAdapter()

    End Function

    Private Function CreateCommand() As IDbCommand

        Return New OleDbCommand()

    End Function

    Private Function CreateCommand(cmdText As String) As IDbCommand

        Return New OleDbCommand(cmdText)

    End Function

    Private Function CreateCommand(cmdText As String, connection As IDbConnection) As IDbCommand

        Dim command As IDbCommand = Nothing

        Try
            command = New OleDbCommand(cmdText, CType(connection, OleDbConnection))
        Catch ex As OleDbException
            If command IsNot Nothing Then command.Dispose()
            Throw New Exception(ex.Message)
        End Try

        Return command

    End Function

    ''' <summary>
    ''' Binds the new command to both the connection and the transaction at construction, wrapping
    ''' an OleDbException the same way as the other factories.
    ''' </summary>
    Private Function CreateCommand(cmdText As String, connection As IDbConnection, transaction As IDbTransaction) As IDbCommand

        Dim command As IDbCommand = Nothing

        Try
            command = New OleDbCommand(cmdText, CType(connection, OleDbConnection), CType(transaction, OleDbTransaction))
        Catch ex As OleDbException
            If command IsNot Nothing Then command.Dispose()
            Throw New Exception(ex.Message)
        End Try

        Return command

    End Function

    Private Function CreateParameter() As IDataParameter

        Return New OleDbParameter()

    End Function

    ''' <summary>
    ''' Maps the column's .NET type to an OLE DB type: Integer and Short become Integer; Boolean,
    ''' Decimal, Double and Date map to their namesakes; every other type, e.g. String or Long, is
    ''' sent as VarChar. The sourceColumn ties the parameter to the DataRow column the adapter reads
    ''' its value from, and callers pass size -1.
    ''' </summary>
    Private Function CreateParameter(parameterName As String, dbType As Type, size As Integer, sourceColumn As String) As IDataParameter


        Dim paramType As OleDbType = OleDbType.IUnknown
        Dim param As IDataParameter

        If dbType.Equals(GetType(Integer)) OrElse dbType.Equals(GetType(Short)) Then
            paramType = OleDbType.Integer
        ElseIf dbType.Equals(GetType(Boolean)) Then
            paramType = OleDbType.Boolean
        ElseIf dbType.Equals(GetType(Decimal)) Then
            paramType = OleDbType.Decimal
        ElseIf dbType.Equals(GetType(Double)) Then
            paramType = OleDbType.Double
        ElseIf dbType.Equals(GetType(Date)) Then
            paramType = OleDbType.Date
        Else
            paramType = OleDbType.VarChar
        End If
        param = New OleDbParameter(parameterName, paramType, size, sourceColumn)

        Return param

    End Function

#End Region

    ''' <summary>
    ''' Raised by the adapter after each row command in InsertByDataTable; for a successful insert
    ''' into a table that recorded an auto-increment column, it reads the new identity and stores it
    ''' in the original DataSet.
    ''' </summary>
    Private Sub HandleRowUpdated(sender As Object, e As OleDbRowUpdatedEventArgs)

        ' Stop if the operation did not succeed.
        If e.Status <> UpdateStatus.Continue Then Exit Sub

        ' Stop if we are not inserting a row
        If e.StatementType <> StatementType.Insert Then Exit Sub

        ' If the EP does not contain a property named AutoIncrementColumn, then
        ' this table does not require autoincrementing column retrieval and
        ' we are done. Otherwise we retrieve the new value of the field.
        If e.Row.Table.ExtendedProperties("AutoIncrementColumnName") Is Nothing Then Exit Sub

        Dim sAutoIncrementColumnName As String
        ' These three values are the ones InsertByDataTable placed in the table's
        ' ExtendedProperties before calling Update.
        sAutoIncrementColumnName = CStr(e.Row.Table.ExtendedProperties("AutoIncrementColumnName"))
        Dim oDS As DataSet = CType(e.Row.Table.ExtendedProperties("OriginalDataSet"), DataSet)
        Dim nTableIndex As Integer = CInt(e.Row.Table.ExtendedProperties("TableIndexInDataset"))

        ' Retrieve the new autoincrement value and store it
        ' in the original dataset. The row of the original
        ' table is found by the primary key of the updated row.
        If e.Row.Table.PrimaryKey.Length = 1 Then
            ' Only single-column keys are handled: a row whose key value is 5 locates the row with
            ' key 5 in origset.Tables(nTableIndex), and if @@IDENTITY returns 57 that row's
            ' auto-increment column becomes 57. The original table needs the same primary key set;
            ' if no row matches, Find returns Nothing and the assignment throws.
            oDS.Tables(nTableIndex).Rows.Find(
                e.Row(e.Row.Table.PrimaryKey(0).ColumnName)).Item(
                sAutoIncrementColumnName) = Integer.Parse(mIdentityCommand.ExecuteScalar.ToString)
        End If

    End Sub

#Region "Private"

    ''' <summary>
    ''' Builds an OLE DB connection string from DatabaseName. When ClearDatabase is "true" in any
    ''' letter case, it deletes an existing file and creates a new database through the catalog;
    ''' otherwise it attaches the catalog to the existing file through an ADODB connection.
    ''' </summary>
    Private Function GetExportCatalog(DSElement As XElement) As ADOX.Catalog

        Dim strFileName As String = DSElement.Attribute("DatabaseName").Value
        Dim blnClearDB As Boolean = DSElement.Attribute("ClearDatabase").Value.ToLower.Equals("true")

        Dim strOleStr As String

        strOleStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFileName & ";"

        Dim CAT = New ADOX.Catalog

        If blnClearDB Then
            Try
                If File.Exists(strFileName) = True Then
                    File.Delete(strFileName)
                End If
            Finally
                ' Create sits in Finally so it is attempted even if the delete throws; the
                ' delete's exception still propagates afterward unless Create throws in turn.
                CAT.Create(strOleStr)
            End Try
        Else
            Dim oConnection As New ADODB.Connection
            oConnection.Provider = "MSDASQL"
            oConnection.Open(strOleStr)
            CAT.ActiveConnection = oConnection
            ' Dropping the local reference leaves the open connection held only by the catalog,
            ' whose ActiveConnection the caller closes when done.
            oConnection = Nothing
        End If

        Return CAT

    End Function

    ''' <summary>
    ''' Opens an existing database file and returns a catalog bound to the open connection; the
    ''' caller must close its ActiveConnection, as GetDBSchema does.
    ''' </summary>
    Private Function GetImportCatalog(strFileName As String) As ADOX.Catalog

        Dim oConnection As New ADODB.Connection
        Dim catDB As New ADOX.Catalog
        Dim strOleStr As String

        oConnection.Provider = "MSDASQL"

        strOleStr = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFileName

        oConnection.Open(strOleStr)
        catDB.ActiveConnection = oConnection

        Return catDB

    End Function

#End Region


End Class

' Stand-in for System.Data.OleDb and the Access database engine, where they can't be had (no Windows):
' a small working replacement that hands the database work to SQLite (Microsoft.Data.Sqlite).
' Only the members that Application calls are here.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Enum OleDbType
        [Integer] = 3
        [Double] = 5
        [Date] = 7
        [Boolean] = 11
        IUnknown = 13
        [Decimal] = 14
        VarChar = 200
    End Enum

    Friend Class OleDbException
        Inherits DbException

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Friend Class OleDbConnection
        Inherits SqliteConnection

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ' "Provider=...;Data Source=<file>" opens that file; as with Access, a file that does not exist is an error.
        ' A connection made without a connection string gets an empty one.
        Public Overrides Property ConnectionString As String
            Get
                Return MyBase.ConnectionString
            End Get
            Set(value As String)
                ' Only Data Source is kept: Provider and every other keyword are dropped, so a
                ' string without Provider is taken here, whereas OleDbConnection refuses it; the
                ' file is opened read-write through SQLite with pooling off.
                Dim builder As New DbConnectionStringBuilder With {.ConnectionString = value}
                MyBase.ConnectionString = If(builder.ContainsKey("Data Source"), New SqliteConnectionStringBuilder With {
                    .DataSource = CStr(builder("Data Source")), .Mode = SqliteOpenMode.ReadWrite, .Pooling = False}.ToString, "")
            End Set
        End Property

        Public Overrides Sub Open()
            Try
                MyBase.Open()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message & " (" & DataSource & ")", ex)
            End Try
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return New OleDbTransaction(Me, BeginTransaction(isolationLevel))
        End Function
    End Class

    ' SQLite's transaction can't be inherited: this one hands its work on to it.
    Friend Class OleDbTransaction
        Inherits DbTransaction

        Private ReadOnly mConnection As OleDbConnection
        Friend ReadOnly Transaction As SqliteTransaction

        Public Sub New(connection As OleDbConnection, transaction As SqliteTransaction)
            mConnection = connection
            Me.Transaction = transaction
        End Sub

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Transaction.IsolationLevel
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
        End Property

        Public Overrides Sub Commit()
            Transaction.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Transaction.Rollback()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Transaction.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Friend Class OleDbCommand
        Inherits SqliteCommand

        Private mTransaction As OleDbTransaction

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String)
            MyBase.New(cmdText)
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            MyBase.New(cmdText, connection)
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection, transaction As OleDbTransaction)
            MyBase.New(cmdText, connection)
            mTransaction = transaction
        End Sub

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return mTransaction
            End Get
            Set(value As DbTransaction)
                mTransaction = CType(value, OleDbTransaction)
            End Set
        End Property

        ' OLE DB binds parameters by position: the n-th ? or @name of the statement takes the n-th parameter.
        ' SELECT @@IDENTITY answers the identity that the connection inserted last.
        Private Function Positional() As SqliteCommand
            Dim command As New SqliteCommand(String.Empty, Connection, mTransaction?.Transaction)
            Dim index As Integer = 0
            ' Quoted text and bracketed names are matched first and given back unchanged, so a ?
            ' or @word inside them is not a parameter; for example "WHERE Name = '?' AND Id = ?"
            ' gets only @p1.
            command.CommandText = Regex.Replace(CommandText, "'[^']*'|\[[^\]]*\]|@@IDENTITY|\?|@\w+",
                Function(m As Match) As String
                    If m.Value.ToUpperInvariant() = "@@IDENTITY" Then Return "last_insert_rowid()"
                    If m.Value.StartsWith("'") OrElse m.Value.StartsWith("[") Then Return m.Value
                    index += 1
                    Return "@p" & index
                End Function, RegexOptions.IgnoreCase)
            For Each parameter As SqliteParameter In Parameters
                command.Parameters.Add(New SqliteParameter("@p" & command.Parameters.Count + 1, parameter.SqliteType) With {.Value = parameter.Value})
            Next
            Return command
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Positional().ExecuteNonQuery()
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Positional().ExecuteScalar()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return Positional().ExecuteReader(behavior)
        End Function
    End Class

    Friend Class OleDbParameter
        Inherits SqliteParameter

        Public Sub New()
        End Sub

        Public Sub New(name As String, dataType As OleDbType, size As Integer, srcColumn As String)
            MyBase.New(name, SqliteTypeOf(dataType), size, srcColumn)
        End Sub

        ''' <summary>
        ''' Date, VarChar, IUnknown and any type not listed are sent as SQLite text, while the real
        ''' OleDbParameter keeps the OleDbType it was given.
        ''' </summary>
        Private Shared Function SqliteTypeOf(dataType As OleDbType) As SqliteType
            Select Case dataType
                Case OleDbType.Integer, OleDbType.Boolean
                    Return SqliteType.Integer
                Case OleDbType.Decimal, OleDbType.Double
                    Return SqliteType.Real
                Case Else
                    Return SqliteType.Text
            End Select
        End Function
    End Class

    Friend Class OleDbRowUpdatedEventArgs
        Inherits RowUpdatedEventArgs

        Public Sub New(dataRow As DataRow, command As IDbCommand, statementType As StatementType, tableMapping As DataTableMapping)
            MyBase.New(dataRow, command, statementType, tableMapping)
        End Sub
    End Class

    ' Fill and Update come from DbDataAdapter: Update runs the insert, update and delete commands row by row.
    Friend Class OleDbDataAdapter
        Inherits DbDataAdapter

        Public Event RowUpdated As EventHandler(Of OleDbRowUpdatedEventArgs)

        Public Sub New()
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Protected Overrides Function CreateRowUpdatedEvent(dataRow As DataRow, command As IDbCommand, statementType As StatementType, tableMapping As DataTableMapping) As RowUpdatedEventArgs
            Return New OleDbRowUpdatedEventArgs(dataRow, command, statementType, tableMapping)
        End Function

        Protected Overrides Sub OnRowUpdated(value As RowUpdatedEventArgs)
            RaiseEvent RowUpdated(Me, CType(value, OleDbRowUpdatedEventArgs))
        End Sub
    End Class

End Namespace

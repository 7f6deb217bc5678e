' Stand-in for the ADOX COM library (Microsoft ADO Ext. for DDL and Security), where it can't be had (no Windows):
' the catalog creates, lists and describes the tables of a SQLite database file.
' Only the members that Application calls are here.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Microsoft.Data.Sqlite

Namespace Global.ADOX

    Friend Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    Friend Enum ColumnAttributesEnum
        adColNullable = 2
    End Enum

    Friend Class Catalog

        Public Property ActiveConnection As ADODB.Connection

        Public ReadOnly Property Tables As Tables

        Public Sub New()
            Tables = New Tables(Me)
        End Sub

        ''' <summary>Makes a new, empty database file and connects to it.</summary>
        Public Sub Create(connectionString As String)
            ActiveConnection = New ADODB.Connection With {.ConnectionString = connectionString}
            File.Open(ActiveConnection.DataSource, FileMode.CreateNew).Dispose()
            ActiveConnection.Open()
        End Sub
    End Class

    Friend Class Tables
        Implements IEnumerable

        Private ReadOnly mCatalog As Catalog

        Public Sub New(catalog As Catalog)
            mCatalog = catalog
        End Sub

        ''' <summary>Creates the table in the database.</summary>
        Public Sub Append(table As Table)
            Dim columns = table.Columns.Select(Function(c) "[" & c.Name & "] " & c.SqlType &
                                                   If((c.Attributes And ColumnAttributesEnum.adColNullable) = 0, " NOT NULL", ""))
            Using command As New SqliteCommand("CREATE TABLE [" & table.Name & "] (" & String.Join(", ", columns) & ")", mCatalog.ActiveConnection)
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Lists the database's tables with their columns: users' tables as "TABLE", SQLite's own as "SYSTEM TABLE".</summary>
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Table)
            Using command As New SqliteCommand("SELECT m.name, p.name FROM sqlite_master AS m, pragma_table_info(m.name) AS p WHERE m.type = 'table'", mCatalog.ActiveConnection),
                  reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim name As String = reader.GetString(0)
                    If list.Count = 0 OrElse list.Last().Name <> name Then
                        list.Add(New Table With {.Name = name, .ParentCatalog = mCatalog,
                                 .Type = If(name.StartsWith("sqlite_"), "SYSTEM TABLE", "TABLE")})
                    End If
                    list.Last().Columns.Append(reader.GetString(1))
                End While
            End Using
            Return list.GetEnumerator()
        End Function
    End Class

    Friend Class Table
        Public Property Name As String
        Public Property Type As String = "TABLE"
        Public Property ParentCatalog As Catalog
        Public ReadOnly Property Columns As New Columns
    End Class

    Friend Class Columns
        Inherits KeyedCollection(Of String, Column)

        Public Sub Append(name As String, Optional type As DataTypeEnum = DataTypeEnum.adVarWChar, Optional definedSize As Integer = 0)
            Add(New Column With {.Name = name, .Type = type, .DefinedSize = definedSize})
        End Sub

        Protected Overrides Function GetKeyForItem(item As Column) As String
            Return item.Name
        End Function
    End Class

    Friend Class Column
        Public Property Name As String
        Public Property Type As DataTypeEnum
        Public Property DefinedSize As Integer
        Public Property Attributes As ColumnAttributesEnum

        ' the SQLite column type that stands for the ADOX data type
        Friend ReadOnly Property SqlType As String
            Get
                Select Case Type
                    Case DataTypeEnum.adInteger
                        Return "INTEGER"
                    Case DataTypeEnum.adDouble
                        Return "DOUBLE"
                    Case DataTypeEnum.adVarWChar
                        Return "VARCHAR(" & DefinedSize & ")"
                    Case Else
                        Return "TEXT"
                End Select
            End Get
        End Property
    End Class

End Namespace

' Stand-in for the ADODB COM library (Microsoft ActiveX Data Objects), where it can't be had (no Windows):
' its connection opens the database through the OleDb stand-in, over SQLite.
Imports System.Data.OleDb

Namespace Global.ADODB

    Friend Class Connection
        Inherits OleDbConnection

        Public Property Provider As String

        Public Overloads Sub Open(connectionString As String)
            Me.ConnectionString = connectionString
            Open()
        End Sub
    End Class

End Namespace

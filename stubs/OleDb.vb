' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement.
' It opens the file named by "Data Source=" in the connection string as a SQLite database,
' through Mono.Data.Sqlite, and runs the given SQL on it. Only the members WebApp2 calls.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Public Property ConnectionString As String
        Friend Connection As SqliteConnection

        Public Sub Open()
            Dim settings As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Connection = New SqliteConnection("Data Source=" & CStr(settings("Data Source")))
            Connection.Open()
        End Sub

        Public Sub Close()
            If Connection IsNot Nothing Then Connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly CommandText As String
        Friend ReadOnly Connection As OleDbConnection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Using command As New SqliteCommand(SelectCommand.CommandText, SelectCommand.Connection.Connection),
                  adapter As New SqliteDataAdapter(command)
                Return adapter.Fill(dataSet, srcTable)
            End Using
        End Function
    End Class

End Namespace

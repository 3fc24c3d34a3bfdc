' Stand-in for System.Data.OleDb, which Mono leaves unimplemented and which has no Jet provider on
' Linux. It holds only the members that DBConnection and Template call and hands the work to SQLite
' through Mono.Data.Sqlite: the file that "Data Source=" names in the connection string is the
' database, Jet's "Select Top n ..." runs as "... Limit n", and "?" parameters bind by position.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
        [Double] = 5
        [Date] = 7
        [Boolean] = 11
        VarChar = 200
        VarWChar = 202
    End Enum

    Public Class OleDbConnection
        Implements IDisposable
        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(ByVal ConnectionString As String)
            ' Jet cannot open a file that is missing, and neither can this.
            Sqlite = New SqliteConnection("Data Source=" & Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value & ";FailIfMissing=True")
        End Sub

        Public Sub Open()
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub

        Friend Function Command(ByVal SQL As String) As SqliteCommand
            Return New SqliteCommand(Regex.Replace(SQL, "^\s*Select\s+Top\s+(\d+)\s+(.*)$", "Select $2 Limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline), Sqlite)
        End Function
    End Class

    Public Class OleDbParameter
        Public Value As Object

        Public Sub New(ByVal Name As String, ByVal Type As OleDbType)
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function Add(ByVal Parameter As OleDbParameter) As OleDbParameter
            Items.Add(Parameter)
            Return Parameter
        End Function
    End Class

    Public Class OleDbCommand
        Public ReadOnly Parameters As New OleDbParameterCollection
        Private ReadOnly Command As SqliteCommand

        Public Sub New(ByVal SQL As String, ByVal Connection As OleDbConnection)
            Command = Connection.Command(SQL)
        End Sub

        ' Unnamed SQLite parameters fill the "?" marks in the order they were added.
        Private Function Bound() As SqliteCommand
            Command.Parameters.Clear()
            For Each Parameter In Parameters.Items
                Command.Parameters.Add(New SqliteParameter With {.Value = Parameter.Value})
            Next
            Return Command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Bound().ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Bound().ExecuteScalar()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Bound().ExecuteReader())
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly Reader As SqliteDataReader

        Friend Sub New(ByVal Reader As SqliteDataReader)
            Me.Reader = Reader
        End Sub

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return Reader(Index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return Reader(Name)
            End Get
        End Property

        Public Sub Close()
            Reader.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Adapter As SqliteDataAdapter

        Public Sub New(ByVal SQL As String, ByVal Connection As OleDbConnection)
            Adapter = New SqliteDataAdapter(Connection.Command(SQL))
        End Sub

        Public Function Fill(ByVal DataSet As DataSet, ByVal TableName As String) As Integer
            Return Adapter.Fill(DataSet, TableName)
        End Function
    End Class

End Namespace

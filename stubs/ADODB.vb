' Stand-in for ADODB: ADO is COM, which does not exist here. It holds only the members that VBPage
' calls and hands the work to SQLite through Mono.Data.Sqlite: the file that "Data Source=" names
' in the connection string is the database. A Recordset reads its rows when it opens.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.ADODB

    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockOptimistic = 3
    End Enum

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Class Connection
        Friend Sqlite As SqliteConnection

        ' A missing database file is an error, as it is for Jet.
        Public Sub Open(ByVal ConnectionString As String)
            Sqlite = New SqliteConnection("Data Source=" & Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value & ";FailIfMissing=True")
            Sqlite.Open()
        End Sub

        Public Function Execute(ByVal CommandText As String) As Recordset
            Dim Result As New Recordset
            Result.Open(CommandText, Me)
            Return Result
        End Function

        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class Field
        Public ReadOnly Value As Object

        Friend Sub New(ByVal Value As Object)
            Me.Value = Value
        End Sub
    End Class

    Public Class Recordset
        Private ReadOnly Rows As New List(Of Object())
        Private FieldCount As Integer
        Private Position As Integer

        Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenDynamic, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockOptimistic, Optional ByVal Options As CommandTypeEnum = CommandTypeEnum.adCmdText)
            Rows.Clear()
            Position = 0
            Using Command As New SqliteCommand(Source, ActiveConnection.Sqlite), Reader = Command.ExecuteReader()
                FieldCount = Reader.FieldCount
                While Reader.Read()
                    Dim Row(FieldCount - 1) As Object
                    Reader.GetValues(Row)
                    Rows.Add(Row)
                End While
            End Using
        End Sub

        ' The first record is 1.
        Public Property AbsolutePosition() As Integer
            Get
                Return Position + 1
            End Get
            Set(ByVal Value As Integer)
                Position = Value - 1
            End Set
        End Property

        Public ReadOnly Property Fields(ByVal Index As Integer) As Field
            Get
                Return New Field(Rows(Position)(Index))
            End Get
        End Property

        ' At most Count rows from the current one, indexed (field, row), and the position moves past them.
        Public Function GetRows(ByVal Count As Integer) As Object(,)
            Count = Math.Max(0, Math.Min(Count, Rows.Count - Position))
            Dim Result(FieldCount - 1, Count - 1) As Object
            For Row = 0 To Count - 1
                For Column = 0 To FieldCount - 1
                    Result(Column, Row) = Rows(Position + Row)(Column)
                Next
            Next
            Position += Count
            Return Result
        End Function

        Public Sub Close()
            Rows.Clear()
        End Sub
    End Class

End Namespace

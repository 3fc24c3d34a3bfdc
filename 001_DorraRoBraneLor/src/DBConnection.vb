Option Explicit On
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration

''' <summary>
''' Wraps one OleDbConnection opened in the constructor from the ConnectionString app setting; it
''' stays open for every call until Dispose closes it.
''' </summary>
Public Class DBConnection
    Private Conn As OleDbConnection
    Private Cmd As OleDbCommand
    Private Cmd2 As OleDbCommand
    Private DA As OleDbDataAdapter
    Private Ds As DataSet
    Public SQLText As String
    Public Sub New()
        Conn = New OleDbConnection(ConfigurationSettings.AppSettings("ConnectionString"))
        Conn.Open()
    End Sub
    Public Sub ExecuteUpdate(ByVal SQL As String)
        ' Each call replaces Cmd or DA, so only the latest command object is kept.
        Cmd = New OleDbCommand(SQL, Conn)
        Cmd.ExecuteNonQuery()
    End Sub
    Public Function ExecuteQuery(ByVal SQL As String) As DataSet
        DA = New OleDbDataAdapter(SQL, Conn)
        Ds = New DataSet
        Ds.Clear()
        ' Results are loaded into a table named "Love", which ExecuteTable returns directly.
        DA.Fill(Ds, "Love")
        ExecuteQuery = Ds
    End Function
    Public Function ExecuteScalar(ByVal SQL As String) As Object
        Cmd = New OleDbCommand(SQL, Conn)
        ExecuteScalar = Cmd.ExecuteScalar()
    End Function
    Public Function ExecuteTable(ByVal SQL As String) As DataTable
        DA = New OleDbDataAdapter(SQL, Conn)
        Ds = New DataSet
        Ds.Clear()
        DA.Fill(Ds, "Love")
        ExecuteTable = Ds.Tables("Love")
    End Function
    Public Function ExecuteReader(ByVal SQL As String) As OleDbDataReader
        Cmd = New OleDbCommand(SQL, Conn)
        ' The reader runs on the shared connection, so it must be read before Dispose closes that
        ' connection.
        ExecuteReader = Cmd.ExecuteReader
    End Function
    Public Sub Dispose()
        If Conn IsNot Nothing Then
            Conn.Close()
            Conn.Dispose()
        End If
    End Sub
    Public WriteOnly Property ParametersSQL() As String
        Set(ByVal Value As String)
            ' Must be set first: it creates Cmd2, which ParametersAdd, ParametersExecute and
            ' ParametersQuery use, and setting it again starts a fresh parameter list.
            Cmd2 = New Oledbcommand(Value, Conn)
        End Set
    End Property
    Public WriteOnly Property ParametersAdd(ByVal Name As String, ByVal OleType As OleDbType) As String
        Set(ByVal Value As String)
            ' OLE DB parameters bind by position to ? placeholders, so they must be added in the
            ' order they appear in the SQL.
            Cmd2.Parameters.Add(New OleDbParameter(Name, OleType)).Value = Value
        End Set
    End Property
    Public Sub ParametersExecute()
        Cmd2.ExecuteNonQuery()
    End Sub
    Public Function ParametersQuery() As OleDbDataReader
        ParametersQuery = Cmd2.ExecuteReader
    End Function
End Class

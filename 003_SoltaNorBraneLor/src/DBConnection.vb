' Opens one OLE DB connection per instance in the constructor, using the ConnectionString setting
' followed by the server-mapped path of the DB setting. The query helpers build a new command or
' adapter on that shared connection. On failure, they write the HTML-encoded SQL to the response,
' close the connection and end the response. Read helpers add one to SQLNum. Parameterized
' statements use a second command: set ParametersSQL, add values through the default property,
' then call ParametersExecute or ParametersQuery.
Imports System
Imports System.Web
Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb

Public Class DBConnection
       Private Conn As OleDbConnection

       Private Cmd As OleDbCommand
       Private Cmd2 As OleDbCommand
       Private DA As OleDbDataAdapter
       Private Ds As DataSet
       Public SQLText As String
       ''' <summary>
       ''' Counts read statements run through this instance; ExecuteUpdate and ParametersExecute do
       ''' not add to it.
       ''' </summary>
       Public SQLNum As Integer
       Public DB As String

       Sub New()
           Dim ConnectionString As String = ConfigurationSettings.AppSettings("ConnectionString")
           DB = ConfigurationSettings.AppSettings("DB")
           Try
               ' The mapped file path is appended directly to the ConnectionString setting, so
               ' that setting must end where the data source path belongs.
               Conn = New OleDb.OleDbConnection(ConnectionString + System.Web.HttpContext.Current.Server.MapPath(DB))
               Conn.Open()
           Catch
               System.Web.HttpContext.Current.Response.Write("数据库连接出错")
               ' Ending the response stops the page rather than letting it go on with a connection
               ' that failed to open.
               System.Web.HttpContext.Current.Response.End()
           End Try
       End Sub

       Sub New(Path As String)
           Dim ConnectionString As String = ConfigurationSettings.AppSettings("ConnectionString")
           ' Path is put in front of the DB setting before mapping, so "../" plus "data/x.mdb"
           ' maps "../data/x.mdb", letting pages in subfolders reach the same file.
           DB = Path + ConfigurationSettings.AppSettings("DB")
           Try
               Conn = New OleDb.OleDbConnection(ConnectionString + System.Web.HttpContext.Current.Server.MapPath(DB))
               Conn.Open()
           Catch
               System.Web.HttpContext.Current.Response.Write("数据库连接出错")
               System.Web.HttpContext.Current.Response.End()
           End Try
       End Sub

	Function ExecuteUpdate(SQL As String) As Integer
		Try
               Cmd = New OleDb.OleDbCommand(SQL, Conn)
			Return Cmd.ExecuteNonQuery()
		Catch
			System.Web.HttpContext.Current.Response.Write("ExecuteUpdate&nbsp;Error:" & System.Web.HttpUtility.HtmlEncode(SQL))
               Conn.Close()
               System.Web.HttpContext.Current.Response.End()
		End Try
	End Function

	Function ExecuteQuery(SQL As String) As DataSet
		Ds = New DataSet()
		Ds.Clear()
		Try
               DA = New OleDb.OleDbDataAdapter(SQL, Conn)
               ' Results always go into a table named "Love", the name ExecuteTable and GetDataRow
               ' read back.
               DA.Fill(Ds, "Love")
               SQLNum += 1
               Return Ds
		Catch
			System.Web.HttpContext.Current.Response.Write("ExecuteQuery&nbsp;&nbsp;Error:" & System.Web.HttpUtility.HtmlEncode(SQL))
               Conn.Close()
               System.Web.HttpContext.Current.Response.End()
		End Try
	End Function

	Function ExecuteScalar(SQL As String) As Object
		Try
               Cmd = New OleDb.OleDbCommand(SQL, Conn)
               SQLNum += 1
               Return Cmd.ExecuteScalar
		Catch
			System.Web.HttpContext.Current.Response.Write("ExecuteScalar&nbsp;&nbsp;Error:" & System.Web.HttpUtility.HtmlEncode(SQL))
               Conn.Close()
               System.Web.HttpContext.Current.Response.End()
		End Try
	End Function

       Function ExecuteTable(SQL As String) As DataTable
           Ds = New DataSet()
           Ds.Clear()
           Try
               DA = New OleDb.OleDbDataAdapter(SQL, Conn)
               SQLNum += 1
               DA.Fill(Ds, "Love")
               Return Ds.Tables("Love")
           Catch
               System.Web.HttpContext.Current.Response.Write("ExecuteTable&nbsp;&nbsp;Error:" & System.Web.HttpUtility.HtmlEncode(SQL))
               Conn.Close()
               System.Web.HttpContext.Current.Response.End()
           End Try
       End Function

       Function GetDataRow(SQL As String) As DataRow()
           Ds = New DataSet()
           Ds.Clear()
           Try
               DA = New OleDb.OleDbDataAdapter(SQL, Conn)
               SQLNum += 1
               DA.Fill(Ds, "Love")
               ' Select with no filter returns every row of the table as an array; a query with no
               ' rows gives a zero-length array.
               Return Ds.Tables("Love").Select()
           Catch
               System.Web.HttpContext.Current.Response.Write("GetRows&nbsp;&nbsp;Error:" & System.Web.HttpUtility.HtmlEncode(SQL))
               Conn.Close()
               System.Web.HttpContext.Current.Response.End()
           End Try
       End Function

       Function ExecuteReader(SQL As String) As OleDbDataReader
           Try
               Cmd = New OleDb.OleDbCommand(SQL, Conn)
               SQLNum += 1
               ' The returned reader stays open on the shared connection, so the caller must close
               ' it before running another command here.
               Return Cmd.ExecuteReader
           Catch
               System.Web.HttpContext.Current.Response.Write("ExecuteReader&nbsp;&nbsp;Error:" & System.Web.HttpUtility.HtmlEncode(SQL))
               Conn.Close()
               System.Web.HttpContext.Current.Response.End()
           End Try
       End Function

       Sub Dispose()
           ' Conn stays Nothing if creating the connection object threw, and this check avoids a
           ' null reference then.
           If (Not (Conn Is Nothing)) Then
               Conn.Close()
               Conn.Dispose()
           End If
       End Sub

	WriteOnly Property ParametersSQL As String
		Set(Value As String)
               ' Each assignment replaces Cmd2 and drops any parameters added before, so set this
               ' first.
               Cmd2 = New OleDb.OleDbCommand(Value, Conn)
		End Set
	End Property

       Default WriteOnly Property ParametersAdd(Name As String, OleType As Object) As String
		Set(Value As String)
               ' OLE DB binds parameters by position, not by Name, so add them in the order their
               ' placeholders appear in ParametersSQL.
               Cmd2.Parameters.Add(New System.Data.OleDb.OleDbParameter(Name, OleType)).Value = Value
           End Set
       End Property

       Function ParametersExecute() As Integer
           ' Unlike the other helpers, errors here and in ParametersQuery reach the caller instead
           ' of ending the response.
           Return Cmd2.ExecuteNonQuery()
       End Function

       Function ParametersQuery() As System.Data.OleDb.OleDbDataReader
           Try
               SQLNum += 1
               Return Cmd2.ExecuteReader()
           Catch ex As System.Exception
               Throw ex
           End Try
       End Function

   End Class

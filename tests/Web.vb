' Runs a test's body inside a real ASP.NET request, as a site's page runs: a site in a new temporary
' folder (a web.config with the parts' settings and zh-CN, this assembly and its references in bin),
' hosted by ApplicationHost, and one SimpleWorkerRequest a test, handled by this class.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Web
Imports System.Web.Hosting
Imports Mono.Data.Sqlite

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Class Web
    Inherits MarshalByRefObject
    Implements IHttpHandler

    ' 001 reads the whole connection string; 002 and 003 append the mapped path of DB to it.
    Public Const Whole As String = "Data Source=|DataDirectory|/001.db"
    Public Const Prefix As String = "Data Source="

    Private Const Config As String = "<configuration><appSettings><add key=""ConnectionString"" value=""{0}"" />" &
        "<add key=""DB"" value=""App_Data/003.db"" /></appSettings><system.web><globalization culture=""zh-CN"" />" &
        "<httpHandlers><add verb=""*"" path=""test.aspx"" type=""BraneLor.Tests.Web, BraneLor.Tests"" /></httpHandlers>" &
        "</system.web></configuration>"

    Private Shared ReadOnly Sites As New Dictionary(Of String, Web)

    ' Outside a request: runs Test again inside one, on the site of ConnectionString, fails when it
    ' fails there, and returns True with what the response wrote in Output. Inside: returns False.
    Public Shared Function Outside(ByVal Test As Action, Optional ByRef Output As String = Nothing, Optional ByVal ConnectionString As String = Whole) As Boolean
        If HttpContext.Current IsNot Nothing Then Return False
        Dim Site As Web = Nothing
        If Not Sites.TryGetValue(ConnectionString, Site) Then
            Dim Folder = Path.Combine(Path.GetTempPath(), "branelor-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(Path.Combine(Folder, "bin"))
            For Each Name In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
                File.Copy(Name, Path.Combine(Folder, "bin", Path.GetFileName(Name)))
            Next
            File.WriteAllText(Path.Combine(Folder, "web.config"), String.Format(Config, ConnectionString))
            Site = ApplicationHost.CreateApplicationHost(GetType(Web), "/", Folder)
            Sites.Add(ConnectionString, Site)
        End If
        Dim Failure As String = Nothing
        Output = Site.Run(Test.Method.DeclaringType.AssemblyQualifiedName, Test.Method.Name, Failure)
        If Failure IsNot Nothing Then Throw New Xunit.Sdk.XunitException(Failure)
        Return True
    End Function

    ' Outside a request: runs Test inside one and checks that the response wrote Message and ended
    ' before Test's next line, which writes "after". Inside: returns False.
    Public Shared Function Ends(ByVal Test As Action, ByVal Message As String, Optional ByVal ConnectionString As String = Whole) As Boolean
        Dim Output As String = Nothing
        If Not Outside(Test, Output, ConnectionString) Then Return False
        Xunit.Assert.Contains(Message, Output)
        Xunit.Assert.DoesNotContain("after", Output)
        Return True
    End Function

    Public Function Run(ByVal TypeName As String, ByVal MethodName As String, ByRef Failure As String) As String
        Dim Writer As New StringWriter
        Dim Request As New Request(Writer, "Type=" & HttpUtility.UrlEncode(TypeName) & "&Method=" & MethodName)
        HttpRuntime.ProcessRequest(Request)
        Request.Done.WaitOne()
        Failure = Request.Failure
        Return Writer.ToString()
    End Function

    Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Test = Type.GetType(Context.Request("Type")).GetMethod(Context.Request("Method"))
        Try
            Test.Invoke(Activator.CreateInstance(Test.DeclaringType), Nothing)
        Catch Ex As Exception
            ' Mono hands some exceptions, an OverflowException among them, on unwrapped.
            Dim Inner = If(TypeOf Ex Is TargetInvocationException, Ex.InnerException, Ex)
            If Not TypeOf Inner Is ThreadAbortException Then CType(CType(Context, IServiceProvider).GetService(GetType(HttpWorkerRequest)), Request).Failure = Inner.ToString()
        End Try
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ' Inside a request: makes the database file at a virtual path anew from a schema that the build
    ' copies to bin (with no schema, keeps the file), then runs the further statements.
    Public Shared Sub Database(ByVal VirtualPath As String, ByVal Schema As String, ParamArray ByVal SQL() As String)
        Dim Name = HttpContext.Current.Server.MapPath(VirtualPath)
        Directory.CreateDirectory(Path.GetDirectoryName(Name))
        If Schema IsNot Nothing Then File.Delete(Name) : SQL = SQL.Prepend(File.ReadAllText(Path.Combine(HttpRuntime.BinDirectory, Schema))).ToArray()
        Using Connection As New SqliteConnection("Data Source=" & Name)
            Connection.Open()
            For Each Statement In SQL
                Using Command As New SqliteCommand(Statement, Connection)
                    Command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Private Class Request
        Inherits SimpleWorkerRequest
        Public ReadOnly Done As New ManualResetEvent(False)
        Public Failure As String

        Public Sub New(ByVal Writer As TextWriter, ByVal Query As String)
            MyBase.New("test.aspx", Query, Writer)
        End Sub

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
        End Sub
    End Class
End Class

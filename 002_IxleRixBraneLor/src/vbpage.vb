Option Strict Off
Option Explicit On 

Imports System.Configuration
Imports System.Web
Imports ADODB
Public Class VBPage
    Public CacheName As String
    ''' <summary>
    ''' ReloadtimType picks the unit for Reloadtime, compared case-insensitively: "h" means hours,
    ''' "m" means minutes and anything else means seconds. Set it before Reloadtime, because the
    ''' unit is read only at the moment Reloadtime is assigned.
    ''' </summary>
    Public ReloadtimType As String
    ''' <summary>
    ''' TDate is the absolute expiry time for the cached record count. Both constructors default it
    ''' to 30 seconds after the object is created.
    ''' </summary>
    Dim TDate As DateTime

    ''' <summary>
    ''' Setting this stores the current time plus Value in the chosen unit. For example,
    ''' ReloadtimType "m" with Value 5 expires five minutes after the assignment, and changing
    ''' ReloadtimType afterwards does not recompute it.
    ''' </summary>
    Public WriteOnly Property Reloadtime() As Integer
        Set(ByVal Value As Integer)
            Select Case LCase(ReloadtimType)
                Case "h"
                    TDate = DateTime.Now.AddHours(Value)
                Case "m"
                    TDate = DateTime.Now.AddMinutes(Value)
                Case "s"
                    TDate = DateTime.Now.AddSeconds(Value)
                Case Else
                    TDate = DateTime.Now.AddSeconds(Value)
            End Select
        End Set
    End Property

    Private Field As String
    Private Table As String
    Private Where As String
    Private OrderBy As String
    Private TID As String
    Private TmpSQL As String
    Private TOther As String
    Private CSQL As String
    Private TPageJS As String

    Private TSQL As System.Array
    Dim Conn As New Connection
    Dim Rs As New Recordset
    ''' <summary>
    ''' Only the RecordCount getter fills TRecordCount, and RecordSet and ShowPages both read it, so
    ''' RecordCount must be read first.
    ''' </summary>
    Dim TRecordCount As Integer = 0

#Region "属性设置"
    Private TShowNum As Integer = 20
    Public Property ShowNum() As Integer
        Get
            Return TShowNum
        End Get
        Set(ByVal Value As Integer)
            TShowNum = CheckNum(Value, 10)
        End Set
    End Property
    Private TRequestPage As Integer = 1
    Public Property RequestPage() As Integer
        Get
            Return TRequestPage
        End Get
        Set(ByVal Value As Integer)
            ' A value below 1 falls back to page 1. A page past the last one is clamped later, in
            ' RecordSet.
            If (Not IsNumeric(Value)) Or Value < 1 Then
                TRequestPage = 1
            Else
                TRequestPage = Value
            End If
        End Set
    End Property
    Public Property Other() As String
        Get
            Return TOther
        End Get
        Set(ByVal Value As String)
            If Value = "" Or IsDBNull(Value) Then
                TOther = ""
            Else
                ' The trailing "&" lets ShowPages append "Page", so "type=2" becomes
                ' "type=2&Page".
                TOther = Value & "&"
            End If
        End Set
    End Property
    Public WriteOnly Property SQL() As String
        Set(ByVal Value As String)
            ' Expects five pipe-separated parts: fields|table|where clause|order by clause|id
            ' column. Indexing throws if there are fewer than five parts. The where and order-by
            ' parts are inserted verbatim, so they must carry their own keywords.
            TSQL = Split(Value, "|")
            Field = TSQL(0)
            Table = TSQL(1)
            Where = TSQL(2)
            OrderBy = TSQL(3)
            TID = TSQL(4)
        End Set
    End Property
    ''' <summary>
    ''' When non-empty, CountSQL replaces the generated count query, and the first field of its
    ''' result is taken as the count.
    ''' </summary>
    Public Property CountSQL() As String
        Get
            Return CSQL
        End Get
        Set(ByVal Value As String)
            CSQL = Value
        End Set
    End Property
    ''' <summary>
    ''' Names the script file under Js/ that ShowPages loads. An empty value selects "Pages".
    ''' </summary>
    Public Property PageJs() As String
        Get
            Return TPageJS
        End Get
        Set(ByVal Value As String)
            If Value = "" Then
                TPageJS = "Pages"
            Else
                TPageJS = Value
            End If
        End Set
    End Property
#End Region

    Dim TPageCount As Integer, TmpPage As Integer, TLT As Integer = 30

    Sub New()
        Dim TDSN As String, TDB As String
        TDate = DateTime.Now.AddSeconds(30)
        ' The connection string is the ConnectionString setting followed directly by the mapped
        ' physical path of the DB setting.
        TDSN = ConfigurationSettings.AppSettings("ConnectionString")
        TDB = ConfigurationSettings.AppSettings("DB")
        Try
            Conn.Open(TDSN & HttpContext.Current.Server.MapPath(TDB))
        Catch
            HttpContext.Current.Response.Write("数据库连接出错")
            HttpContext.Current.Response.End()
        End Try
    End Sub
    Sub New(ByVal Path As String)
        Dim TDSN As String, TDB As String
        TDate = DateTime.Now.AddSeconds(30)
        TDSN = ConfigurationSettings.AppSettings("ConnectionString")
        TDB = ConfigurationSettings.AppSettings("DB")
        Try
            Conn.Open(TDSN & HttpContext.Current.Server.MapPath(Path & TDB))
        Catch
            HttpContext.Current.Response.Write("数据库连接出错")
            HttpContext.Current.Response.End()
        End Try
    End Sub
    ''' <summary>
    ''' Once Conn is set to Nothing, any later query on this instance fails.
    ''' </summary>
    Public Sub Dispose()
        If Not Conn Is Nothing Then
            Conn.Close()
            Conn = Nothing
        End If
    End Sub
#Region "内置函数"
    Private Sub Echo(ByVal Str As String)
        HttpContext.Current.Response.Write(Str)
    End Sub
#End Region

    Public ReadOnly Property RecordCount() As Integer
        Get
            If CSQL = "" Or IsDBNull(CSQL) Then
                TmpSQL = "Select Count(" & TID & ") From " & Table & " " & Where
            Else
                TmpSQL = CSQL
            End If
            ' The count is queried again when the cache entry is missing or holds 0. Otherwise the
            ' value stored under the CacheName key is reused, and that value is shared by every
            ' instance using the same CacheName.
            If HttpContext.Current.Cache("WELVEREN_" & CacheName) = Nothing Or HttpContext.Current.Cache("WELVEREN_" & CacheName) = 0 Then
                TRecordCount = Conn.Execute(TmpSQL).Fields(0).Value
                ' Absolute expiry at TDate, with no sliding window.
                HttpContext.Current.Cache.Insert("WELVEREN_" & CacheName, TRecordCount, Nothing, TDate, System.TimeSpan.Zero)
            Else
                TRecordCount = HttpContext.Current.Cache("WELVEREN_" & CacheName)
            End If
            RecordCount = TRecordCount
        End Get
    End Property
    ''' <summary>
    ''' Removes a cached count so the next RecordCount read queries again, for example after rows
    ''' change.
    ''' </summary>
    Public Sub DelCache(ByVal TName As String)
        HttpContext.Current.Cache.Remove("WELVEREN_" & TName)
    End Sub
    ''' <summary>
    ''' Returns DBNull when the count is 0. Otherwise it returns the two-dimensional array from
    ''' GetRows, with fields in the first dimension and rows in the second.
    ''' </summary>
    Public Function RecordSet()
        RecordSet = DBNull.Value
        If TRecordCount > 0 Then
            ' Rounds up: 45 records at 20 per page gives 45\20 = 2, and the remainder of 5 makes
            ' it 3 pages.
            If TRecordCount Mod TShowNum = 0 Then
                TPageCount = TRecordCount \ TShowNum
            Else
                TPageCount = TRecordCount \ TShowNum + 1
            End If
            If TPageCount < 1 Then TPageCount = 1
            ' Clamps the requested page into 1..TPageCount, so page 7 becomes 3 when there are 3
            ' pages.
            TmpPage = CheckNum(TRequestPage, 1, TPageCount)
            TmpSQL = "Select " & Field & " From " & Table & " " & Where & " " & OrderBy
            Try
                Rs.Open(TmpSQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic, ADODB.CommandTypeEnum.adCmdText)
                ' AbsolutePosition is 1-based, so page 3 at 20 per page starts at record 41.
                Rs.AbsolutePosition = (TmpPage - 1) * TShowNum + 1
                ' Reads at most ShowNum rows, which means 5 rows on page 3 of the 45-record
                ' example.
                RecordSet = Rs.GetRows(TShowNum)
                Rs.Close()
            Catch
                ' On a failed query, writes the query text and ends the response.
                HttpContext.Current.Response.Write("SQL出错:" & TmpSQL)
                HttpContext.Current.Response.End()
            End Try
        End If
    End Function

#Region "内置函数"
    ''' <summary>
    ''' Returns Str unchanged unless iEndNum is 0 or more, in which case the result is clamped into
    ''' iStartNum..iEndNum.
    ''' </summary>
    Private Function CheckNum(ByVal [Str] As Integer, ByVal iStartNum As Integer, Optional ByVal iEndNum As Integer = -1) As Integer
        If Not IsNumeric([Str]) Then
            CheckNum = iStartNum
        Else
            CheckNum = [Str]
        End If
        If iEndNum > -1 Then
            If CheckNum < iStartNum Then CheckNum = iStartNum
            If CheckNum > iEndNum Then CheckNum = iEndNum
        End If
    End Function
#End Region

  
    ''' <summary>
    ''' Emits a script tag loading Js/PageJs.Js, then a call to its Pages function with the
    ''' requested page, page count, record count and the Other prefix plus "Page". Call it after
    ''' RecordSet so that TPageCount is set.
    ''' </summary>
    Public Function ShowPages() As String
        ShowPages = "<Script Language='JavaScript' Src='Js/" & TPageJS & ".Js'></Script>"
        '以下一行为有刷翻页
        ShowPages = ShowPages & "<Script Language='JavaScript'>Pages(" & TRequestPage & "," & TPageCount & "," & TRecordCount & ",'" & TOther & "Page');</Script>"
    End Function
End Class

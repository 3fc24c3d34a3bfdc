Option Explicit On

Imports Microsoft.VisualBasic 
Imports System.Web 
Imports System.Web.Caching 

''' <summary>
''' Stores named values in the ASP.NET Cache under CacheName, an underscore and the lowercased name,
''' each expiring at the absolute time TDate.
''' </summary>
Public Class VBCache 
Dim LocalCacheName As String 
Public ReloadTimeType As String = "s" ' 时间类型,[d天/h小时/m分/s秒] 
Public CacheName As String = "WYD" ' 标题,起几个服务器扩展名,以免重名 
Private TDate As DateTime 
''' <summary>
''' Computes TDate from the current time when this is set, not when a value is stored, so
''' ReloadTimeType must be set first; unknown types count as seconds.
''' </summary>
WriteOnly Property Reloadtime() As Integer 
    Set(ByVal Reloadtime As Integer) 
        Select Case LCase(ReloadTimeType) 
            Case "d" 
                TDate = DateTime.Now.AddDays(Reloadtime) 
            Case "h" 
                TDate = DateTime.Now.AddHours(Reloadtime) 
            Case "m" 
                TDate = DateTime.Now.AddMinutes(Reloadtime) 
            Case "s" 
                TDate = DateTime.Now.AddSeconds(Reloadtime) 
            Case Else 
                TDate = DateTime.Now.AddSeconds(Reloadtime) 
        End Select 
    End Set 
End Property 
WriteOnly Property Name() As String 
    Set(ByVal theValue As String) 
        LocalCacheName = LCase(theValue) 
    End Set 
End Property 
Public Property Value() 
    Get 
        Value = System.Web.HttpContext.Current.Cache(CacheName & "_" & LocalCacheName) 
    End Get 
    Set(ByVal Value) 
        SetCache(Value) 
    End Set 
End Property 
Public Sub New() 
    ' With the default "s" type, entries written from this instance expire 30 seconds after
    ' construction.
    Reloadtime = 30 
End Sub 
Private Sub SetCache(ByVal NewValue) 
    ' TimeSpan.Zero means no sliding expiration, so reads do not extend the entry's life.
    System.Web.HttpContext.Current.Cache.Insert(CacheName & "_" & LocalCacheName, NewValue, Nothing, TDate, TimeSpan.Zero) 
    ' 此语句中 TDate 是一绝对的时间，若是一段时间,可以修改为TimeSpan.FromDays(7)这种形式 
End Sub 
Public Function IsEmpty() As Boolean 
    ' Returns True once the entry has expired or been removed, since Value then gives Nothing.
    If HttpContext.Current.Cache(Cachename & "_" & LocalCacheName) Is Nothing Then 
        IsEmpty = True 
    Else 
        IsEmpty = False 
    End If 
End Function 
Public Sub DelCache(ByVal TName As String) 
    System.Web.HttpContext.Current.Cache.Remove(CacheName & "_" & LCase(TName)) 
End Sub 
End Class 

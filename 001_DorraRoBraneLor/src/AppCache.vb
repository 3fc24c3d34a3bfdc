Option Explicit On
Imports Microsoft.VisualBasic 
Imports System.Web 
Imports System.Web.Caching 
''' <summary>
''' Keeps values in application state shared by all requests; each entry is an array with the value
''' in slot 0 and the time it was stored in slot 1.
''' </summary>
Public Class AppCache 
Inherits System.Web.UI.Page 
Dim LocalCacheName As String 
Dim CacheData 
''' <summary>
''' Read as minutes: ObjIsEmpty compares elapsed seconds with 60 * Reloadtime, so 14400 means 864000
''' seconds, or ten days.
''' </summary>
Public Reloadtime As Double = 14400 
''' <summary>
''' Built from the physical path with "index.asp", colons and backslashes removed, e.g. C:\web\app
''' gives DorraRo_Cwebapp, so each site folder gets its own keys.
''' </summary>
Public CacheName As String = "DorraRo_" & Replace(Replace(Replace(Server.MapPath("."), "index.asp", ""), ":", ""), "\", "") 
Private Sub SetCache(ByVal SetName, ByVal NewValue) 
    HttpContext.Current.Application.Lock() 
    HttpContext.Current.Application.Item(SetName) = NewValue 
    HttpContext.Current.Application.UnLock() 
End Sub 
Public Sub MakeEmpty(ByVal MyCaheName) 
    HttpContext.Current.Application.Lock() 
    ' Unlike Name, the argument is not lowercased. The key is kept but holds "", so ObjIsEmpty
    ' returns True and the Value getter raises.
    HttpContext.Current.Application.Item(CacheName & "_" & MyCaheName) = "" 
    HttpContext.Current.Application.UnLock() 
End Sub 
Public WriteOnly Property Name() As String 
    Set(ByVal theValue As String) 
        LocalCacheName = LCase(theValue) 
    End Set 
End Property 
Public Property Value() 
    Get 
        If LocalCacheName <> "" Then 
            CacheData = HttpContext.Current.Application(CacheName & "_" & LocalCacheName) 
            ' Only an array written by the setter counts as data; anything else, such as the ""
            ' left by MakeEmpty, raises.
            If IsArray(CacheData) Then 
                Value = CacheData(0) 
            Else 
                Err.Raise(vbObjectError + 1, "DorraroCacheServer", " The CacheData Is Empty.") 
            End If 
        Else 
            Err.Raise(vbObjectError + 1, "DorraroCacheServer", " please change the CacheName.") 
        End If 
    End Get 
    Set(ByVal Value) 
        If LocalCacheName <> "" Then 
            CacheData = HttpContext.Current.Application(CacheName & "_" & LocalCacheName) 
            If IsArray(CacheData) Then 
                CacheData(0) = Value 
                CacheData(1) = Now 
            Else 
                ' Upper bound 2 gives three slots; only 0 and 1 are used.
                CacheData = New Object(2) {} 
                CacheData(0) = Value 
                CacheData(1) = Now 
            End If 
            SetCache(CacheName & "_" & LocalCacheName, CacheData) 
        Else 
            Err.Raise(vbObjectError + 1, "DorraroCacheServer", " please change the CacheName.") 
        End If 
    End Set 
End Property 
''' <summary>
''' True when the entry is missing, is not an array, lacks a date in slot 1, or is Reloadtime
''' minutes old or more.
''' </summary>
Public Function ObjIsEmpty() 
    ObjIsEmpty = True 
    CacheData = HttpContext.Current.Application(CacheName & "_" & LocalCacheName) 
    If Not (IsArray(CacheData)) Then Exit Function 
    If Not (IsDate(Cachedata(1))) Then Exit Function 
    If DateDiff("s", CacheData(1), Now()) < 60 * Reloadtime Then ObjIsEmpty = False 
End Function 
Public Sub DelCache(ByVal MyCaheName) 
    HttpContext.Current.Application.Lock() 
    HttpContext.Current.Application.Contents.Remove(CacheName & "_" & MyCaheName) 
    HttpContext.Current.Application.UnLock() 
End Sub 
End Class 

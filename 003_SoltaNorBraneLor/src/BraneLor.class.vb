'============================================================
'功能说明:所有常用的功能类
'============================================================
Imports System.Web
Imports System.Web.Security
''' <summary>
''' AppCache keeps values in the ASP.NET Application state as arrays holding a value in slot 0 and
''' its store time in slot 1, under keys made of CacheName, "_" and a lower-cased name. Template
''' uses it to hold one template column per page and template ID: OpenFile serves that column from
''' the cache while it is fresh, otherwise reads it through DBConnection and caches it. TemplateID
''' must be set before OpenFile or PageName runs. Sections are then cut out between [Name] and
''' [/Name] markers, with brackets inside stored content escaped as {LFG} and {RFG}. MD5 returns a
''' lower-case FormsAuthentication MD5 hex hash.
''' </summary>
Public Class AppCache
    Inherits System.Web.UI.Page
    '***************************************************
    '说明：Cache操作类
    '***************************************************
    Public Reloadtime As Double = 14400   '设置数据缓存的时间，单位分钟
    ''' <summary>
    ''' Drive colons and backslashes are removed from the physical path so each application folder
    ''' gets its own key prefix; for example C:\web\site becomes DorraRo_Cwebsite.
    ''' </summary>
    Public CacheName As String = "DorraRo_" & Replace(Replace(Replace(Server.MapPath("."), "index.asp", ""), ":", ""), "\", "") '缓存的名称，当执行批量操作时，程序会在这个名称后加入"_"再加入缓存中文件名
    Private LocalCacheName As String    '缓存数据中数字的键，默认为空，表示为数组的第一个
    Private CacheData As Object
    ''' <summary>
    ''' Locking the Application object stops two requests from writing the same key at once.
    ''' </summary>
    Private Sub SetCache(ByVal SetName, ByVal NewValue)
        HttpContext.Current.Application.Lock()
        HttpContext.Current.Application.Item(SetName) = NewValue
        HttpContext.Current.Application.UnLock()
    End Sub
    '清空缓存中数据
    Public Sub MakeEmpty(ByVal MyCaheName)
        HttpContext.Current.Application.Lock()
        ' The key is kept but set to an empty string; since that is not an array, ObjIsEmpty then
        ' returns True and reading Value raises an error.
        HttpContext.Current.Application.Item(CacheName & "_" & MyCaheName) = ""
        HttpContext.Current.Application.UnLock()
    End Sub
    '设定缓存数据中数字的键，默认为空，表示为数组的第一个
    Public WriteOnly Property Name() As String
        Set(ByVal Value As String)
            ' Lower-casing makes keys case-insensitive, which is why Template also lower-cases the
            ' key it passes to DelCache.
            LocalCacheName = LCase(Value)
        End Set
    End Property
    '设定当前的缓存数据
    Public Property Value() As Object
        Get
            ' The getter needs a name set through Name and a stored array, and raises a custom
            ' error if either is missing.
            If LocalCacheName <> "" Then
                CacheData = HttpContext.Current.Application(CacheName & "_" & LocalCacheName)
                If IsArray(CacheData) = True Then
                    Return CacheData(0)
                Else
                    Err.Raise(vbObjectError + 1, "DorraroCacheServer", " The CacheData Is Empty.")
                End If
            Else
                Err.Raise(vbObjectError + 1, "DorraroCacheServer", " please change the CacheName.")
            End If
        End Get
        Set(ByVal Value As Object)
            If LocalCacheName <> "" Then
                CacheData = HttpContext.Current.Application(CacheName & "_" & LocalCacheName)
                If IsArray(CacheData) = True Then
                    ' An existing array is refilled and stored again, so each write also refreshes
                    ' the timestamp that ObjIsEmpty checks.
                    CacheData(0) = Value
                    CacheData(1) = Now
                Else
                    ' ReDim(2) creates slots 0 to 2, of which only 0 and 1 are used.
                    ReDim CacheData(2)
                    CacheData(0) = Value
                    CacheData(1) = Now
                End If
                Call SetCache(CacheName & "_" & LocalCacheName, CacheData)
            Else
                Err.Raise(vbObjectError + 1, "DorraroCacheServer", " please change the CacheName.")
            End If
        End Set
    End Property
    '返回当前的对象是否有效，即是否过期
    Public Function ObjIsEmpty()
        ' Returns False only when an array is stored, slot 1 holds a date and that date is younger
        ' than Reloadtime minutes; with the default of 14400, that is under 864000 seconds.
        ObjIsEmpty = True
        CacheData = HttpContext.Current.Application(CacheName & "_" & LocalCacheName)
        If IsArray(CacheData) = False Then Exit Function
        If IsDate(CacheData(1)) = False Then Exit Function
        If DateDiff("s", CacheData(1), Now()) < (60 * Reloadtime) Then
            ObjIsEmpty = False
        End If
    End Function
    '删除缓存中数据
    Public Sub DelCache(ByVal MyCaheName)
        HttpContext.Current.Application.Lock()
        ' Unlike MakeEmpty, this removes the key entirely.
        HttpContext.Current.Application.Contents.Remove(CacheName & "_" & MyCaheName)
        HttpContext.Current.Application.UnLock()
    End Sub
End Class
Public Class MD5
    '***************************************************
    '说明：MD5操作类
    '***************************************************

    '定义密码的位数，可设置 16 ，32
    Public Length As Integer = 32

    '小写加密　« 以 ASP.NET 中的 FormsAuthentication.HashPasswordForStoringInConfigFile 函数实现的 MD5 函数
    Public Function HEXMD5(ByVal Text As String) As String
        Dim tmp As String
        tmp = LCase(MakeMD5(Text))
        ' The 16-character form is the middle of the 32-digit hex digest, characters 9 through 24.
        If Length = 16 Then tmp = Mid(tmp, 9, 16)
        Return tmp
    End Function

    '自动加密
    Private Function MakeMD5(ByVal Pass As String) As String
        MakeMD5 = FormsAuthentication.HashPasswordForStoringInConfigFile(Pass, "MD5")
    End Function
End Class
Public Class Template
    Public TemplateContent As String '保存到数据库里的内容
    Public TemplateID As Integer 'ID
    ''' <summary>
    ''' This value is in minutes and is copied into the cache on each OpenFile, so 200 means 12000
    ''' seconds.
    ''' </summary>
    Public ReloadTime As Integer = 200 '缓存的时间
    Private TmName As String '私有模型名称
    Private TmPage As String
    Private Cache As New AppCache
    Public WriteOnly Property PageName() As String
        Set(ByVal value As String)
            OpenFile(value)
        End Set
    End Property
    Public Sub OpenFile(ByVal PageTName As String)
        TmPage = PageTName
        ' Each page name and template ID pair gets its own cache entry.
        Cache.Name = "Template_" & PageTName & "_" & TemplateID
        Cache.Reloadtime = ReloadTime
        If Not Cache.ObjIsEmpty Then
            TemplateContent = Cache.Value
        Else
            ' An empty name, or one containing "]", cannot be used as the bracketed column name in
            ' the query, so output is ended through StopWrite.
            If PageTName Is Nothing OrElse PageTName = "" OrElse InStr(PageTName, "]") > 0 Then
                Call ShowMsg("1没有模版或已被删除了！<br><A HREF=Cookies.asp?TempID=0>请点这里更新你的Cookies</A>")
                StopWrite()
            End If
            With New DBConnection
                ' The page name chooses the column, and TemplateID chooses the row.
                Dim DR As OleDb.OleDbDataReader = .ExecuteReader("Select Top 1 [" & PageTName & "] From Template Where ID=" & TemplateID)
                If DR.Read Then
                    TemplateContent = DR(0)
                    ' Storing through the Value setter also stamps the time that starts the
                    ' freshness window.
                    Cache.Value = DR(0)
                Else
                    Call ShowMsg("1没有模版或已被删除了！<br><A HREF=Cookies.asp?TempID=0>请点这里更新你的Cookies</A>")
                    .Dispose()
                    StopWrite()
                End If
                .Dispose()
            End With
        End If
    End Sub
    Public Function ReadTemplate(ByVal TempName As String) As String
        ' Both markers must be present before GetStr runs; otherwise the response is ended.
        If IsFound(TempName) = False Then
            Call ShowMsg("模版不存在")
            StopWrite()
        End If
        Dim str = GetStr(TempName)
        Return WriteReplace(str)
    End Function
    Public Function ReadTemplate() As String
        ' The section name comes from the Name property, which must be set first.
        If IsFound(TmName) = False Then
            Call ShowMsg("模版不存在")
            StopWrite()
        End If
        Dim str = GetStr(TmName)
        Return WriteReplace(str)
    End Function
    Public Function EditTempLate(ByVal TempName, ByVal FileContent)
        If IsFound(TempName) = False Then
            Call ShowMsg("模版不存在")
            StopWrite()
        End If
        Dim StrTmp = GetStr(TempName)
        ' The whole old section, markers included, is swapped for escaped new content wrapped in
        ' newlines, and the full changed text is returned while TemplateContent itself stays
        ' unchanged.
        StrTmp = Replace(TemplateContent, "[" & TempName & "]" & StrTmp & "[/" & TempName & "]", "[" & TempName & "]" & vbNewLine & SaveReplace(FileContent) & vbNewLine & "[/" & TempName & "]")
        ' Removing the cache entry makes the next OpenFile for this page reload from the database.
        Cache.DelCache(LCase("Template_" & TmPage & "_" & TemplateID))
        Return StrTmp
    End Function
    Private Function GetStr(ByVal TempName As String) As String
        Dim StartStr, EndStr
        StartStr = "[" & TempName & "]"
        EndStr = "[/" & TempName & "]"
        Dim StartPos = InStr(TemplateContent, StartStr)
        ' The search for the end marker starts after the start marker. For "x[a]hi[/a]", StartPos
        ' is 2, the search starts at 5, EndPos is 7, and Mid takes 2 characters: "hi".
        Dim EndPos = InStr(StartPos + Len(StartStr), TemplateContent, EndStr)
        Dim Str
        Try
            ' If the end marker comes before the start marker, the length is negative, so Mid
            ' throws and the catch reports the section.
            Str = Mid(TemplateContent, StartPos + Len(StartStr), EndPos - StartPos - Len(StartStr))
        Catch
            Call ShowMsg("在处理[" & TempName & "]模版时出错")
            StopWrite()
        End Try
        Return Str
    End Function
    Private Function IsFound(ByVal TempName As String) As Boolean
        ' This checks only that both markers exist, not their order.
        Return InStr(TemplateContent, "[" & TempName & "]") > 0 And InStr(TemplateContent, "[/" & TempName & "]") > 0
    End Function
    Private Function WriteReplace(ByVal Str As String) As String
        ' This reverses SaveReplace, so brackets in saved content come back without being read as
        ' section markers.
        Str = Replace(Str, "{LFG}", "[")
        Str = Replace(Str, "{RFG}", "]")
        Return Str
    End Function
    Private Function SaveReplace(ByVal Str As String) As String
        Str = Replace(Str, "[", "{LFG}")
        Str = Replace(Str, "]", "{RFG}")
        Return Str
    End Function
    Private Sub ShowMsg(ByVal Msg As String)
        HttpContext.Current.Response.Write("<br><font style='font-size:12px;color:blue'>" & Msg & "</font>")
    End Sub
    Private Sub StopWrite()
        HttpContext.Current.Response.Write("<br><font style='font-size:12px;color:red'>程序被终止</font><br><a href='javascript:history.go(-1);' style='font-size:12px'>返回上一页</a>")
        ' Response.End stops the page, so no code after a StopWrite call runs.
        HttpContext.Current.Response.End()
    End Sub
    Public WriteOnly Property Name() As String
        Set(ByVal value As String)
            TmName = value
        End Set
    End Property

End Class

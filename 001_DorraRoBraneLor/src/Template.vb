' Loads the text of the template with the given TemplateID, first from an AppCache entry and
' otherwise from the Template table, which then fills the cache. It cuts out one section marked as
' [Name]...[/Name] and turns {LFG}/{RFG} back into brackets. It then applies the queued Name/Value
' replacements. Callers set TemplateID and call OpenFile, then set TemplateName, add pairs and
' call TemplateExecute; on any failure a message is written and the response is ended.
Imports system.Data
Imports System.Web
Public Class Template
    Public TemplateContent As String
    Public TemplateID As Integer
    Private Re As Repl
    Private TmName As String
    ''' <summary>
    ''' Holds the Repl pairs queued by AddReplace; setting TemplateName clears it, so pairs must be
    ''' added after the name.
    ''' </summary>
    Private Arr As New ArrayList
    Sub OpenFile()
        Dim app As AppCache = New AppCache
        app.Name = "Template" & TemplateID
        app.Reloadtime = 5000
        If Not app.ObjIsEmpty Then
            TemplateContent = app.Value
        Else
            Dim dc As DBConnection = New DBConnection
            Dim dr As oleDb.OleDbDataReader
            dr = dc.ExecuteReader("Select Top 1 TemplateContent From Template Where TemplateID=" & TemplateID)
            If dr.Read Then
                TemplateContent = dr(0)
                app.Value = dr(0)
            Else
                ' StopWrite ends the response, so when no row is found the request stops here and
                ' the later Dispose is not reached.
                ShowMsg("没有模版或已被删除了！<br><A HREF=Cookies.asp?TempID=0>请点这里更新你的Cookies</A>") : dc.Dispose() : StopWrite()
            End If
            dc.Dispose()
        End If
    End Sub
    Private Function ReadTemplate(ByVal TempName As String) As String
        ' Only checks that both markers occur somewhere, not that the closing one follows the
        ' opening one.
        If Not IsFound(TempName) Then ShowMsg("模版不存在") : StopWrite()
        Dim Str = GetStr(TempName)
        ReadTemplate = WriteReplace(Str)
    End Function
    Private Function GetStr(ByVal TempName As String) As String
        Dim StartStr, EndStr, Start As Object
        StartStr = "[" & TempName & "]"
        EndStr = "[/" & TempName & "]"
        Start = InStr(TemplateContent, StartStr)
        ' The search starts after the opening marker; if no closing marker follows, EndPos is 0
        ' and the negative length below raises an error that jumps to Err.
        Dim EndPos = InStr(Start + Len(StartStr), TemplateContent, EndStr)
        On Error GoTo Err
        ' Example: content "[a]xy[/a]" gives Start 1 and EndPos 6, so the length is 6-1-3 = 2 and
        ' the result is "xy", with both markers left out.
        GetStr = Mid(TemplateContent, Start + Len(StartStr), EndPos - Start - Len(StartStr))
        Exit Function
Err:
        ShowMsg("在处理[" & TempName & "]模版时出错") : StopWrite()
    End Function
    Private Function IsFound(ByVal TempName As String) As Boolean
        IsFound = False
        If InStr(TemplateContent, "[" & TempName & "]") > 0 And InStr(TemplateContent, "[/" & TempName & "]") > 0 Then IsFound = True
    End Function
    Private Function WriteReplace(ByVal Str As String) As String
        ' Reverses SaveReplace, so stored text can hold literal brackets without them being read
        ' as section markers.
        Str = Replace(Str, "{LFG}", "[")
        Str = Replace(Str, "{RFG}", "]")
        WriteReplace = Str
    End Function
    Private Function SaveReplace(ByVal Str As String) As String
        Str = Replace(Str, "[", "{LFG}")
        Str = Replace(Str, "]", "{RFG}")
        SaveReplace = Str
    End Function
    Private Sub ShowMsg(ByVal Msg As String)
        HttpContext.current.Response.Write("<br><font style='font-size:12px;color:blue'>" & Msg & "</font>")
    End Sub
    Private Sub StopWrite()
        HttpContext.current.Response.Write("<br><font style='font-size:12px;color:red'>程序被终止</font><br><a href='javascript:history.go(-1);' style='font-size:12px'>返回上一页</a>")
        HttpContext.current.Response.End()
    End Sub
    WriteOnly Property TemplateName() As String
        Set(ByVal Value As String)
            Arr.Clear()
            TmName = Value
        End Set
    End Property
    Sub AddReplace(ByVal Name As String, ByVal Value As Object)
        ' A new Repl is made on each call, so each queued item is a separate object even though
        ' the field is reused.
        Re = New Repl
        Re.Name = Name
        Re.Value = Value
        Arr.Add(Re)
    End Sub
    Function TemplateExecute() As String
        Dim i As Integer
        Dim Res() As Repl = Arr.ToArray(GetType(Repl))
        Dim ts As String
        ts = ReadTemplate(TmName)
        ' Pairs run in the order they were added, each on the output of the last; pairs
        ' ("{a}","{b}") then ("{b}","x") turn "{a}" into "x".
        For i = 0 To Res.Length - 1
            ts = Replace(ts, Res(i).Name, Res(i).Value)
        Next
        Return ts
    End Function
End Class
Public Class Repl
    Public Name As String
    Public Value As Object
End Class

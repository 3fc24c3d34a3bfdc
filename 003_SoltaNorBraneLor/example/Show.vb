' The example page of 003: one section of a page's template from the database, and the MD5 of a
' text from the query. Default.aspx?ID=1&Page=Home&Name=Main&Text=abc
Imports System.Web
Imports SoltaNor.BraneLor

Public Class Show
    Implements IHttpHandler

    Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Page As New Template With {.TemplateID = Val(Context.Request("ID")), .PageName = Context.Request("Page")}
        Context.Response.Write(Page.ReadTemplate(Context.Request("Name")))
        Context.Response.Write("<p>MD5: " & New MD5().HEXMD5(Context.Request("Text") & "") & "</p>")
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class

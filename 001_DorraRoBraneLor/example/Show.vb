' The example page of 001: one section of a template from the database, with a text from the query
' put in through TextClass.UBB. Default.aspx?TemplateID=1&TemplateName=Main&Text=[b]hi[/b]
Imports System.Web
Imports DorraRo.BraneLor

Public Class Show
    Implements IHttpHandler

    Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim Page As New Template With {.TemplateID = Val(Context.Request("TemplateID"))}
        Page.OpenFile()
        Page.TemplateName = Context.Request("TemplateName")
        Page.AddReplace("{Text}", TextClass.UBB(TextClass.HTMLEnCode(Context.Request("Text")), False))
        Context.Response.Write(Page.TemplateExecute())
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class

' The example page of 002: a paged list of the table Item, five rows a page, with the links that
' ShowPages and Js/Pages.Js write. Default.aspx?Page=2
Imports System.Web
Imports IxleRix.BraneLor

Public Class Show
    Implements IHttpHandler

    Public Sub ProcessRequest(ByVal Context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim List As New VBPage With {.SQL = "ID,Name|Item||Order By ID|ID", .ShowNum = 5, .CacheName = "Item", .PageJs = "", .Other = "", .RequestPage = Val(Context.Request("Page"))}
        Context.Response.Write("<p>" & List.RecordCount & "</p><ul>")
        Dim Rows = List.RecordSet()
        If IsArray(Rows) Then
            For Row = 0 To UBound(Rows, 2)
                Context.Response.Write("<li>" & Rows(0, Row) & " " & HttpUtility.HtmlEncode(Rows(1, Row)) & "</li>")
            Next
        End If
        Context.Response.Write("</ul>" & List.ShowPages())
        List.Dispose()
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class

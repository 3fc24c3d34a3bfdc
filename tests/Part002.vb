Imports System.Web
Imports IxleRix.BraneLor
Imports Xunit

Public Class VBPage002
    ' 25 rows, ID 1 to 25.
    Private Shared Sub Items()
        ' With no schema the file is kept. The recursive query inserts rows 1 to 25, named n1 to
        ' n25.
        Web.Database("App_Data/003.db", Nothing, "Drop Table If Exists Item", "Create Table Item (ID Integer Primary Key, Name Text)",
            "With Recursive N(I) As (Select 1 Union All Select I + 1 From N Where I < 25) Insert Into Item Select I, 'n' || I From N")
    End Sub

    Private Shared Function List(ByVal CacheName As String, ByVal Page As Integer) As VBPage
        Return New VBPage With {.SQL = "ID,Name|Item||Order By ID|ID", .ShowNum = 10, .CacheName = CacheName, .RequestPage = Page, .PageJs = "", .Other = "Kind=1"}
    End Function

    ' The IDs of the rows that RecordSet gives for a page.
    Private Shared Function Ids(ByVal Page As Integer) As Integer()
        Dim Pages = List("Ids", Page)
        Assert.Equal(25, Pages.RecordCount)
        Dim Rows As Object(,) = Pages.RecordSet()
        ' RecordSet is indexed (field, row), so dimension 1 counts the rows and field 0 is ID.
        Return Enumerable.Range(0, Rows.GetLength(1)).Select(Function(Row) CInt(Rows(0, Row))).ToArray()
    End Function

    <Fact> Public Sub PagesOfTheRows()
        If Web.Outside(AddressOf PagesOfTheRows, Nothing, Web.Prefix) Then Return
        Items()
        Assert.Equal(Enumerable.Range(1, 10), Ids(1))
        Assert.Equal(Enumerable.Range(11, 10), Ids(2))
        Assert.Equal(Enumerable.Range(21, 5), Ids(3))
        ' With 10 a page, 25 rows make 3 pages, and a page past the end gives the last one, rows
        ' 21 to 25.
        Assert.Equal(Enumerable.Range(21, 5), Ids(9))
        Dim Pages = List("Ids", 2)
        Assert.Equal(25, Pages.RecordCount)
        Assert.Equal("n11", Pages.RecordSet()(1, 0))
        ' The script call gets the current page 2, the page count 3, the record count 25, and
        ' Other with "&Page" appended.
        Assert.Equal("<Script Language='JavaScript' Src='Js/Pages.Js'></Script><Script Language='JavaScript'>Pages(2,3,25,'Kind=1&Page');</Script>", Pages.ShowPages())
    End Sub

    <Fact> Public Sub CountIsCachedUntilDelCache()
        If Web.Outside(AddressOf CountIsCachedUntilDelCache, Nothing, Web.Prefix) Then Return
        Items()
        Assert.Equal(25, List("Count", 1).RecordCount)
        Web.Database("App_Data/003.db", Nothing, "Insert Into Item Values (26, 'n26')")
        Dim Pages = List("Count", 1)
        ' The count of 25 is cached under the CacheName "Count", so row 26 stays unseen until
        ' DelCache drops it.
        Assert.Equal(25, Pages.RecordCount)
        Pages.DelCache("Count")
        Assert.Equal(26, Pages.RecordCount)
        Pages = List("Counted", 1)
        ' CountSQL replaces the count query, so RecordCount returns whatever it selects.
        Pages.CountSQL = "Select 7"
        Assert.Equal(7, Pages.RecordCount)
    End Sub

    <Fact> Public Sub MissingDatabaseEndsTheResponse()
        If Web.Ends(AddressOf MissingDatabaseEndsTheResponse, "数据库连接出错", Web.Prefix) Then Return
        ' The connection string gets "Missing/" before the DB path, a file that does not exist, so
        ' opening fails and VBPage writes its message and ends the response.
        Dim Pages As New VBPage("Missing/")
        HttpContext.Current.Response.Write("after")
    End Sub
End Class

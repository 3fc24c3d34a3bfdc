Imports System.Web
Imports SoltaNor.BraneLor
Imports Xunit

Public Class AppCache003
    <Fact> Public Sub ValueLivesForReloadtime()
        If Web.Outside(AddressOf ValueLivesForReloadtime, Nothing, Web.Prefix) Then Return
        ' The shared jobs of 001 run against 003's AppCache on the site whose connection string is
        ' only the prefix.
        AppCache001.Jobs(Function(Name) New AppCache With {.Name = Name})
    End Sub
End Class

Public Class MD5003
    <Fact> Public Sub HexOfTheText()
        If Web.Outside(AddressOf HexOfTheText, Nothing, Web.Prefix) Then Return
        Assert.Equal("881406c58a9db43d8eb2931f2e748825", New MD5().HEXMD5("BraneLor"))
        ' A Length of 16 gives the middle 16 of the 32 hex digits, starting at the ninth.
        Assert.Equal("8a9db43d8eb2931f", New MD5 With {.Length = 16}.HEXMD5("BraneLor"))
    End Sub
End Class

Public Class DBConnection003
    <Fact> Public Sub WritesAndReadsBack()
        If Web.Outside(AddressOf WritesAndReadsBack, Nothing, Web.Prefix) Then Return
        Web.Database("App_Data/003.db", "003.sql")
        Dim Db As New DBConnection
        ' ExecuteUpdate returns the affected row count: 1 for this insert, 2 for the update below,
        ' which touches both rows.
        Assert.Equal(1, Db.ExecuteUpdate("Insert Into Template (ID, Home) Values (1, 'one')"))
        Db.ExecuteUpdate("Insert Into Template (ID, Home) Values (2, 'two')")
        Assert.Equal(2, Db.ExecuteUpdate("Update Template Set List = 'l'"))
        Assert.Equal("two", Db.ExecuteQuery("Select * From Template Order By ID").Tables("Love").Rows(1)("Home"))
        Assert.Equal(2, Db.ExecuteTable("Select * From Template").Rows.Count)
        ' GetDataRow returns the rows, and (0) is the first in ID order.
        Assert.Equal("one", Db.GetDataRow("Select Home From Template Order By ID")(0)("Home"))
        Assert.Equal(2L, Db.ExecuteScalar("Select Count(*) From Template"))
        Dim Reader = Db.ExecuteReader("Select Top 1 Home From Template Order By ID Desc")
        Assert.True(Reader.Read())
        Assert.Equal("two", Reader(0))
        Reader.Close()
        Db.ParametersSQL = "Insert Into Template (ID, Home) Values (?, ?)"
        Db.ParametersAdd("ID", 3) = "3"
        Db.ParametersAdd("Home", 202) = "three"
        Assert.Equal(1, Db.ParametersExecute())
        ' Running the same insert a second time fails, and the test only expects an exception.
        Assert.ThrowsAny(Of Exception)(Function() Db.ParametersExecute())
        Db.ParametersSQL = "Select Home From Template Where ID = ?"
        Db.ParametersAdd("ID", 3) = "3"
        Reader = Db.ParametersQuery()
        Assert.True(Reader.Read())
        Assert.Equal("three", Reader("Home"))
        Reader.Close()
        Assert.Equal(6, Db.SQLNum)
        Db.Dispose()
        Web.Database("Sub/App_Data/003.db", "003.sql", "Insert Into Template (ID, Home) Values (1, 'sub')")
        ' A DBConnection built with "Sub/" reads the database under Sub/App_Data, not the one at
        ' the site root.
        Assert.Equal("sub", New DBConnection("Sub/").ExecuteScalar("Select Home From Template"))
    End Sub

    <Fact> Public Sub BadSQLEndsTheResponse()
        ' The reported SQL is HTML-encoded, and the label is separated from the text by two
        ' &nbsp;.
        If Web.Ends(AddressOf BadSQLEndsTheResponse, "ExecuteQuery&nbsp;&nbsp;Error:Select &lt;x&gt;", Web.Prefix) Then Return
        Web.Database("App_Data/003.db", "003.sql")
        Call New DBConnection().ExecuteQuery("Select <x>")
        HttpContext.Current.Response.Write("after")
    End Sub
End Class

Public Class Template003
    Private Const Home As String = "a[Main]Hi {LFG}b{RFG}[/Main]z"

    <Fact> Public Sub ReadsAndEditsSections()
        If Web.Outside(AddressOf ReadsAndEditsSections, Nothing, Web.Prefix) Then Return
        Web.Database("App_Data/003.db", "003.sql", "Insert Into Template (ID, Home) Values (1, '" & Home & "')")
        Dim Page As New Template With {.TemplateID = 1, .PageName = "Home"}
        ' No load call is made: assigning TemplateID and PageName is enough to fill
        ' TemplateContent from the Home column of row 1.
        Assert.Equal(Home, Page.TemplateContent)
        Assert.Equal("Hi [b]", Page.ReadTemplate("Main"))
        Page.Name = "Main"
        ' With no argument, ReadTemplate uses the Name property as the section.
        Assert.Equal("Hi [b]", Page.ReadTemplate())
        ' EditTempLate returns the whole content with the section replaced. The new text is
        ' wrapped in vbNewLine, and its brackets become {LFG} and {RFG}.
        Assert.Equal("a[Main]" & vbNewLine & "New {LFG}c{RFG}" & vbNewLine & "[/Main]z", Page.EditTempLate("Main", "New [c]"))
        ' The edit is returned, not stored in TemplateContent.
        Assert.Equal(Home, Page.TemplateContent)
    End Sub

    <Fact> Public Sub EditDropsTheCachedPage()
        If Web.Outside(AddressOf EditDropsTheCachedPage, Nothing, Web.Prefix) Then Return
        Web.Database("App_Data/003.db", "003.sql", "Insert Into Template (ID, List) Values (2, '[Main]old[/Main]')")
        Dim Page As New Template With {.TemplateID = 2, .PageName = "List"}
        Web.Database("App_Data/003.db", "003.sql", "Insert Into Template (ID, List) Values (2, '[Main]new[/Main]')")
        ' The file was rebuilt with 'new', yet a fresh instance still reads 'old' from the cached
        ' page.
        Assert.Equal("old", New Template With {.TemplateID = 2, .PageName = "List"}.ReadTemplate("Main"))
        Page.EditTempLate("Main", "new")
        ' After EditTempLate, a fresh instance reads the rebuilt row.
        Assert.Equal("new", New Template With {.TemplateID = 2, .PageName = "List"}.ReadTemplate("Main"))
    End Sub

    <Fact> Public Sub MissingRowEndsTheResponse()
        If Web.Ends(AddressOf MissingRowEndsTheResponse, "1没有模版或已被删除了！", Web.Prefix) Then Return
        Web.Database("App_Data/003.db", "003.sql")
        Dim Page As New Template With {.TemplateID = 404, .PageName = "Home"}
        HttpContext.Current.Response.Write("after")
    End Sub

    <Fact> Public Sub BracketInPageNameEndsTheResponse()
        If Web.Ends(AddressOf BracketInPageNameEndsTheResponse, "1没有模版或已被删除了！", Web.Prefix) Then Return
        ' A page name containing "]" is refused with the same message as a missing row, even
        ' though no database is set up here.
        Dim Page As New Template With {.TemplateID = 1, .PageName = "Ho]me"}
        HttpContext.Current.Response.Write("after")
    End Sub

    <Fact> Public Sub MissingSectionEndsTheResponse()
        If Web.Ends(AddressOf MissingSectionEndsTheResponse, "模版不存在", Web.Prefix) Then Return
        ' TemplateContent is set directly, so no database is touched; the section "Other" is
        ' absent.
        Call New Template With {.TemplateContent = Home}.ReadTemplate("Other")
        HttpContext.Current.Response.Write("after")
    End Sub
End Class

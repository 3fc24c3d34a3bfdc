Imports System.Threading
Imports System.Web
Imports DorraRo.BraneLor
Imports Xunit

Public Class AppCache001
    ' The jobs of an AppCache that Make gives: 001's and 003's classes are alike.
    Public Shared Sub Jobs(ByVal Make As Func(Of String, Object))
        ' Make returns Object, so every member call on Cache below binds late, which lets one body
        ' check the AppCache of either part.
        Dim Cache = Make("Job")
        ' 1 / 60 is a Double of about 0.0167; the test expects the value gone once the thread has
        ' slept 1.1 seconds.
        Cache.Reloadtime = 1 / 60
        Cache.Value = "v"
        Assert.Equal("v", Cache.Value)
        Assert.False(Cache.ObjIsEmpty)
        Thread.Sleep(1100)
        Assert.True(Cache.ObjIsEmpty)
        Cache.Value = "v"
        ' The argument is "job" in lower case while Name is "Job", and the test still expects the
        ' entry gone.
        Cache.MakeEmpty("job")
        Assert.True(Cache.ObjIsEmpty)
        Cache.Value = "v"
        Cache.DelCache("job")
        Assert.True(Cache.ObjIsEmpty)
        ' Reading Value of a cache that was never filled throws rather than returning Nothing;
        ' ThrowsAny accepts any exception type as long as the message holds that text.
        Assert.Contains("The CacheData Is Empty", Assert.ThrowsAny(Of Exception)(Function() Make("Never").Value).Message)
    End Sub

    <Fact> Public Sub ValueLivesForReloadtime()
        ' From the test runner Outside reruns this method inside a hosted request and returns
        ' True, so the body below runs only inside ASP.NET, on the site of the whole 001
        ' connection string.
        If Web.Outside(AddressOf ValueLivesForReloadtime) Then Return
        Jobs(Function(Name) New AppCache With {.Name = Name})
    End Sub
End Class

Public Class VBCache001
    <Fact> Public Sub ValueLivesUntilTheAbsoluteTime()
        If Web.Outside(AddressOf ValueLivesUntilTheAbsoluteTime) Then Return
        Dim Cache As New VBCache With {.Name = "Job", .ReloadTimeType = "s", .Reloadtime = 1}
        Cache.Value = "v"
        Assert.Equal("v", Cache.Value)
        Assert.False(Cache.IsEmpty)
        ' Unlike AppCache.Value, a VBCache that was never given a value reports IsEmpty instead of
        ' throwing.
        Assert.True(New VBCache With {.Name = "Never"}.IsEmpty)
        Dim Table As New VBCache With {.Name = "Table", .Value = New Data.DataTable}
        ' A DataTable with no rows still counts as a value, so IsEmpty is False.
        Assert.False(Table.IsEmpty)
        Thread.Sleep(1100)
        ' One second with ReloadTimeType "s" has passed, so the first entry has expired.
        Assert.True(Cache.IsEmpty)
    End Sub

    <Fact> Public Sub DelCacheTakesTheName()
        If Web.Outside(AddressOf DelCacheTakesTheName) Then Return
        Dim Cache As New VBCache With {.Name = "Del"}
        Cache.Value = "v"
        Cache.DelCache("Del")
        Assert.True(Cache.IsEmpty)
    End Sub
End Class

Public Class TextClass001
    <Fact> Public Sub WidthsCountCJKAsTwo()
        If Web.Outside(AddressOf WidthsCountCJKAsTwo) Then Return
        ' Each CJK character counts as two and each Latin letter as one, so 2 + 2 + 1 + 1 = 6.
        Assert.Equal(6, TextClass.Length("例子ab"))
        ' Characters are kept while the running width stays within the limit, then "..." is
        ' appended. For 3: 例 gives 2, and 子 would make 4, so only 例 stays. For 5: 例子a reaches 5
        ' and b would make 6. A text whose width already fits, such as "ab" for 2, comes back
        ' without dots.
        Assert.Equal("例...", TextClass.Left("例子ab", 3))
        Assert.Equal("例子a...", TextClass.Left("例子abc", 5))
        Assert.Equal("ab", TextClass.Left("ab", 2))
        Assert.Equal("***", TextClass.Strings("*"c, 3))
    End Sub

    <Fact> Public Sub IsNumericWantsDigitsAboveZero()
        If Web.Outside(AddressOf IsNumericWantsDigitsAboveZero) Then Return
        Assert.True(TextClass.IsNumeric("12"))
        Assert.False(TextClass.IsNumeric(""))
        Assert.False(TextClass.IsNumeric("0"))
        Assert.False(TextClass.IsNumeric("1a"))
        ' Empty, "0", mixed and 11-digit strings are all rejected.
        Assert.False(TextClass.IsNumeric("12345678901"))
    End Sub

    <Fact> Public Sub BadWordsAndEncoding()
        If Web.Outside(AddressOf BadWordsAndEncoding) Then Return
        Assert.Equal("a *** word", TextClass.ChkBadWords("a bad word", "bad"))
        ' The "|" separated list matches regardless of case, and each hit becomes one asterisk per
        ' character: BAD gives three and Ugly gives four.
        Assert.Equal("*** and ****", TextClass.ChkBadWords("BAD and Ugly", "bad|ugly"))
        ' The angle brackets, quote and apostrophe become entities and the space becomes &nbsp;. A
        ' blank line (two CRLFs) becomes "</P><P> " and a single CRLF becomes "<BR> ".
        Assert.Equal("&lt;b&gt;&nbsp;&quot;x&#39;</P><P> y<BR> z", TextClass.HTMLEnCode("<b> ""x'" & vbCrLf & vbCrLf & "y" & vbCrLf & "z"))
        ' Apostrophes are doubled and Chr(0) is dropped.
        Assert.Equal("it''s", TextClass.CheckStr("it's" & Chr(0)))
    End Sub

    <Fact> Public Sub UBBMakesHtml()
        If Web.Outside(AddressOf UBBMakesHtml) Then Return
        Assert.Equal("<b>x</b>", TextClass.UBB("[b]x[/b]", False))
        Assert.Equal("<A HREF=""http://a.com/"" TARGET=_blank>A</A>", TextClass.UBB("[url=http://a.com/]A[/url]", False))
        Assert.Equal("see <a target=_blank href=http://a.com/p>http://a.com/p</a> now", TextClass.UBB("see http://a.com/p now", False))
        Assert.Contains("<TD class=#F4F1CA width=""100%"">q</td>", TextClass.UBB("[QUOTE]q[/QUOTE]", False))
        ' A script scheme is broken by turning its first letter into a character reference inside
        ' <I>. An event name inside a tag's attribute is broken the same way.
        Assert.Equal("<I>&#106avascript</I>:x", TextClass.UBB("javascript:x", False))
        Assert.Equal("<font color=red <I>&#111nfocus</I>=x>t</font>", TextClass.UBB("[color=red onfocus=x]t[/color]", False))
        ' With False the FLASH tag stays as plain text; only True expands it into an object with a
        ' movie PARAM.
        Assert.Equal("[FLASH]f.swf[/FLASH]", TextClass.UBB("[FLASH]f.swf[/FLASH]", False))
        Assert.Contains("<PARAM NAME=movie VALUE=""f.swf"">", TextClass.UBB("[FLASH]f.swf[/FLASH]", True))
    End Sub
End Class

Public Class DBConnection001
    <Fact> Public Sub WritesAndReadsBack()
        If Web.Outside(AddressOf WritesAndReadsBack) Then Return
        ' The file is rebuilt from 001.sql on each run, so the inserts below start from an empty
        ' Template table.
        Web.Database("App_Data/001.db", "001.sql")
        Dim Db As New DBConnection
        Db.ExecuteUpdate("Insert Into Template Values (1, 'one')")
        Db.ExecuteUpdate("Insert Into Template Values (2, 'two')")
        ' ExecuteQuery fills a DataSet whose table is named "Love"; Rows(1) is the second row in
        ' TemplateID order.
        Assert.Equal("two", Db.ExecuteQuery("Select * From Template Order By TemplateID").Tables("Love").Rows(1)("TemplateContent"))
        Assert.Equal(2, Db.ExecuteTable("Select * From Template").Rows.Count)
        ' SQLite returns Count(*) as a 64-bit integer, hence 2L.
        Assert.Equal(2L, Db.ExecuteScalar("Select Count(*) From Template"))
        ' OleDbConnection.Command rewrites Jet's "Select Top 1" into "Limit 1" for SQLite.
        Dim Reader = Db.ExecuteReader("Select Top 1 TemplateContent From Template Order By TemplateID Desc")
        Assert.True(Reader.Read())
        Assert.Equal("two", Reader(0))
        Assert.False(Reader.Read())
        Reader.Close()
        ' 3 and 202 are OleDbType.Integer and VarWChar: outside the part that type is seen twice, so
        ' it is passed as its number.
        Db.ParametersSQL = "Insert Into Template Values (?, ?)"
        ' ParametersAdd is a property indexed by name and type; assigning to it sets the value.
        ' The "?" marks are filled in the order the values were added.
        Db.ParametersAdd("ID", 3) = "3"
        Db.ParametersAdd("Content", 202) = "three"
        Db.ParametersExecute()
        Db.ParametersSQL = "Select TemplateContent From Template Where TemplateID = ?"
        Db.ParametersAdd("ID", 3) = "3"
        Reader = Db.ParametersQuery()
        Assert.True(Reader.Read())
        Assert.Equal("three", Reader("TemplateContent"))
        Reader.Close()
        Db.Dispose()
    End Sub
End Class

Public Class Template001
    <Fact> Public Sub LoadsOnceThenCachesAndFillsASection()
        If Web.Outside(AddressOf LoadsOnceThenCachesAndFillsASection) Then Return
        Web.Database("App_Data/001.db", "001.sql", "Insert Into Template Values (7, 'x[Main]Hi {Name} {LFG}b{RFG}[/Main]y')")
        Dim Page As New Template With {.TemplateID = 7}
        Page.OpenFile()
        Assert.Equal("x[Main]Hi {Name} {LFG}b{RFG}[/Main]y", Page.TemplateContent)
        ' The file now holds 'changed' for ID 7, yet the new instance gets the first content, so
        ' OpenFile serves it from a cache that outlives the rebuilt database.
        Web.Database("App_Data/001.db", "001.sql", "Insert Into Template Values (7, 'changed')")
        Dim Again As New Template With {.TemplateID = 7}
        Again.OpenFile()
        Assert.Equal(Page.TemplateContent, Again.TemplateContent)
        Again.TemplateName = "Main"
        Again.AddReplace("{Name}", "Lor")
        ' Only the text between [Main] and [/Main] is returned: {Name} is replaced, and {LFG} and
        ' {RFG} become "[" and "]".
        Assert.Equal("Hi Lor [b]", Again.TemplateExecute())
    End Sub

    <Fact> Public Sub MissingTemplateEndsTheResponse()
        ' Ends checks that the message was written and that the response ended before "after".
        If Web.Ends(AddressOf MissingTemplateEndsTheResponse, "没有模版或已被删除了！") Then Return
        Web.Database("App_Data/001.db", "001.sql")
        ' Call is needed because a Visual Basic statement cannot begin with New; ID 404 is absent
        ' from the fresh database.
        Call New Template With {.TemplateID = 404}.OpenFile()
        HttpContext.Current.Response.Write("after")
    End Sub
End Class
